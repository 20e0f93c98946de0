' Processes one card-reader enrollment transaction on a worker thread, turning an XML message from
' a reader into a new or updated user record in the enrollment database held by objVelocity. The
' work runs as a chain of checks. It unpacks the argument collection, validates and parses the
' XML, filters by message number, loads the printed card data and reader certificates, and then
' looks up an existing user by FASCN or UUID UDF values. Next it checks the certificates, and
' finally either updates an existing user's certificates or creates, groups and processes a new
' user, with optional PAM enrollment. Each outcome is written to the thread log through objMessage
' and announced by exactly one Nornetro* event. Every Exit Sub is preceded by DecrementThreadCount
' to balance the IncrementThreadCount at entry. GetUuidUdfFieldNumber only formats UDF text for
' log messages.
Imports System.Drawing
Imports System.Threading

Partial Friend Class ServiceFunctions

#Region "message processing method"

  ''' <summary>
  ''' Thread entry point; objCollection must be a Microsoft.VisualBasic.Collection built by the
  ''' caller with six items in a fixed 1-based order, as read below.
  ''' </summary>
  Private Sub ProcessNORNETROListenerTransaction(ByVal objCollection As Object)
    ' Accumulates the log text for this transaction; each exit path hands it to one of the Write*
    ' helpers before dropping it.
    Dim objMessage As New System.Text.StringBuilder
    objMessage.AppendLine("Processing NORNETRO Transaction from event received at: " & Now.ToString)

    ' Raised here and lowered on every return path below, so any new early exit must also call
    ' DecrementThreadCount or the count stays high.
    IncrementThreadCount()

    ' Items are read by 1-based position: transaction data, thread, FASCN UDF array, UUID UDF,
    ' allowed message numbers, database. Changing the caller's Add order changes which object
    ' lands in each typed variable.
    Dim objNewCollection As Microsoft.VisualBasic.Collection = objCollection
    Dim objTransactionData As CEnroller.CNornetroTransactionData = objNewCollection.Item(1)
    Dim objThread As Thread = objNewCollection.Item(2)
    Dim arrFascnUdf As CConfig.CFascnUDF() = objNewCollection.Item(3)
    Dim objUuidUdf As CConfig.CUuidUDF = objNewCollection.Item(4)
    Dim arrTransactionNums As Long() = objNewCollection.Item(5)
    Dim objVelocity As EnrollmentDatabase = objNewCollection.Item(6)

    ' Clears only this method's ByVal copy of the reference; the caller's collection is
    ' unaffected.
    objCollection = Nothing

    Dim strClientIP As String = ""
    Dim intClientPort As Integer
    Dim strClientInfo As String = ""
    Dim strError As String = ""
    Dim strUserName As String
    Dim xmlIncomingData As Xml.XmlDocument
    Dim xmlBaseNode As Xml.XmlNode
    Dim lngTransactionMessageNumber As Long
    Dim x As Long
    Dim blnProcessTransaction As Boolean
    Dim objPrintedInfo As CPrintedInfo
    Dim objPhoto As Bitmap
    Dim strUserFirstName As String
    Dim strUserLastName As String
    Dim strReaderIP As String
    Dim strFascnData As String
    Dim arrPivCertData As Byte()
    Dim arrCardCertData As Byte()
    Dim blnPivCardFound As Boolean
    Dim blnAuthCardFound As Boolean
    Dim blnPivIcardFound As Boolean

    ' The two null checks run before strClientInfo is built, so their error text and events carry
    ' empty client details.
    If objTransactionData Is Nothing Then
      strError = "CNornetroTransactionData instance is NULL"
      WriteThreadError(objMessage, strError, strClientInfo, objVelocity)
      objMessage = Nothing
      RaiseEvent NornetroUserRegistrationFailed("", "", strError)
      DecrementThreadCount()
      Exit Sub
    End If

    If objVelocity Is Nothing Then
      strError = "CDb instance is NULL"
      WriteThreadError(objMessage, strError, strClientInfo, objVelocity)
      objMessage = Nothing
      RaiseEvent NornetroUserRegistrationFailed("", "", strError)
      DecrementThreadCount()
      Exit Sub
    End If


    ' strClientInfo has the form "(client IP=<ip>, port=<port>)" and is appended to every later
    ' error log.
    strClientIP = objTransactionData.m_strNornetroIP
    intClientPort = objTransactionData.m_intNornetroPort
    strClientInfo = "(client IP=" & strClientIP & ", port=" & intClientPort & ")"

    objMessage.AppendLine("Client connection info is: " & strClientInfo)

    ' In VB a Nothing string compares equal to "", so a missing XML string is rejected here as
    ' well as an empty one.
    If objTransactionData.m_strTransactionXml = "" Then
      strError = "CNornetroTransactionData transaction xml string is blank"
      WriteThreadError(objMessage, strError, strClientInfo, objVelocity)
      objMessage = Nothing
      RaiseEvent NornetroUserRegistrationFailed(strClientIP, "", strError)
      DecrementThreadCount()
      Exit Sub
    End If

    xmlIncomingData = Nothing

    ' xmlIncomingData is cleared first and filled by LoadXmlDoc; the raw text is echoed into the
    ' error so malformed input can be inspected.
    If Not LoadXmlDoc(objTransactionData.m_strTransactionXml, xmlIncomingData, False) Then
      strError = "Unexpected error: CNornetroTransactionData transaction xml is not valid xml; received data is '" & objTransactionData.m_strTransactionXml & "'"
      WriteThreadError(objMessage, strError, strClientInfo, objVelocity)
      objMessage = Nothing
      RaiseEvent NornetroUserRegistrationFailed(strClientIP, "", strError)
      DecrementThreadCount()
      Exit Sub
    End If

    ' Every later lookup (message number, PIV data) starts from this root node, so a document
    ' without one stops here.
    xmlBaseNode = GetRootNode(xmlIncomingData)

    If xmlBaseNode Is Nothing Then
      strError = "Unexpected error: root node not found in incoming xml data"
      WriteThreadError(objMessage, strError, strClientInfo, objVelocity)
      objMessage = Nothing
      RaiseEvent NornetroUserRegistrationFailed(strClientIP, "", strError)
      DecrementThreadCount()
      Exit Sub
    End If

    ' -1 marks "not read yet"; LoadMessageNumber overwrites it on success.
    lngTransactionMessageNumber = -1

    If Not LoadMessageNumber(xmlBaseNode, lngTransactionMessageNumber, strError) Then
      strError = "LoadMessageNumber failed with error: " & strError
      WriteThreadError(objMessage, strError, strClientInfo, objVelocity)
      objMessage = Nothing
      RaiseEvent NornetroUserRegistrationFailed(strClientIP, "", strError)
      DecrementThreadCount()
      Exit Sub
    End If

    ' When arrTransactionNums is Nothing, every message number passes this check, as in the
    ' checks below.
    blnProcessTransaction = False
    If arrTransactionNums Is Nothing Then
      blnProcessTransaction = True
    Else
      ' Linear search over the configured numbers. With {1001, 1002} and message 1002 the match is
      ' at x = 1 and the loop exits; with message 1003 nothing matches and the transaction is
      ' dropped below.
      For x = 0 To UBound(arrTransactionNums)
        If arrTransactionNums(x) = lngTransactionMessageNumber Then
          blnProcessTransaction = True
          Exit For
        End If
      Next
    End If

    ' An unlisted message number is treated as "not for us": its log is written but no failure
    ' event is raised.
    If Not blnProcessTransaction Then
      objMessage.AppendLine("Current NORNETRO Message number is '" & lngTransactionMessageNumber & "'; this number is not configured for PIV Registration processing.  This transaction is being ignored")
      WriteAllThreadInfo(objMessage, objVelocity)
      objMessage = Nothing
      DecrementThreadCount()
      Exit Sub
    End If

    ' Both outputs start as Nothing and are filled by LoadPivData; everything after a True result
    ' uses objPrintedInfo.m_strName without a null check.
    objPrintedInfo = Nothing

    objPhoto = Nothing

    If Not LoadPivData(xmlBaseNode, objMessage, objPhoto, objPrintedInfo, strError, True, "") Then
      strError = "LoadPivData failed: " & strError
      ' From here on failures go through WriteThreadAndVelocityEventError, which also records the
      ' message number and client IP with the error.
      WriteThreadAndVelocityEventError(objMessage, strError, strClientInfo, lngTransactionMessageNumber, strClientIP, objVelocity)
      objMessage = Nothing
      RaiseEvent NornetroUserRegistrationFailed(strClientIP, "", strError)
      DecrementThreadCount()
      Exit Sub
    End If

    strUserFirstName = ""
    strUserLastName = ""
    ' The parsed first and last names become the new user's names in SaveNewUser and appear in the
    ' log lines below.
    ParseFirstLastName(objPrintedInfo.m_strName, strUserFirstName, strUserLastName)

    strReaderIP = ""
    strFascnData = ""
    arrPivCertData = Nothing
    arrCardCertData = Nothing
    blnPivCardFound = False
    blnAuthCardFound = False
    blnPivIcardFound = False

    ' Besides the outputs declared just above, the UDF objects are passed in, and their m_strValue
    ' is checked right after, so a successful load is expected to have filled them.
    ' blnPivIcardFound decides whether FASCN or UUID identity is used from here on.
    If Not LoadReaderCertData(False, objMessage, xmlIncomingData, arrFascnUdf, objUuidUdf, strReaderIP, strFascnData, blnPivIcardFound, arrPivCertData, arrCardCertData, strError) Then
      ' Only a positive message number is matched again against the configured list before this
      ' failure is reported.
      If lngTransactionMessageNumber > 0 Then
        If arrTransactionNums Is Nothing Then
          blnProcessTransaction = True
        Else
          For x = 0 To UBound(arrTransactionNums)
            If arrTransactionNums(x) = lngTransactionMessageNumber Then
              blnProcessTransaction = True
              Exit For
            End If
          Next
        End If
      End If

      If Not blnProcessTransaction Then
        ' An ignored transaction is logged only when g_fLogAllTransactions is set; otherwise it
        ' ends silently.
        If g_fLogAllTransactions Then
          objMessage.AppendLine("The current transaction number: '" & lngTransactionMessageNumber & "' is not configured for enrollment.  This transaction is being ignored")
          WriteAllThreadInfo(objMessage, objVelocity)
          objMessage = Nothing
        End If
        DecrementThreadCount()
        Exit Sub
      End If

      ' The whole incoming XML is appended to the error so the failed reader data can be seen in
      ' the log.
      strError = "LoadReaderCertData failed: " & strError & "; incoming transaction data is: " & vbNewLine & xmlIncomingData.OuterXml
      WriteThreadAndVelocityEventError(objMessage, strError, strClientInfo, lngTransactionMessageNumber, strClientIP, objVelocity)
      objMessage = Nothing
      RaiseEvent NornetroUserRegistrationFailed(strClientIP, objPrintedInfo.m_strName, strError)
      DecrementThreadCount()
      Exit Sub
    End If

    objMessage.AppendLine("Successfully loaded NORNETRO data; NORNETRO Reader's IP address is '" & strReaderIP & "', transaction message number is '" & lngTransactionMessageNumber & "'")
    objMessage.AppendLine("PrintedInformation Name for current PIV card is '" & objPrintedInfo.m_strName & "', (Parsed FirstName='" & strUserFirstName & "', LastName='" & strUserLastName & "')")

    ' Same membership test as earlier, repeated now that the reader data has loaded, before any
    ' database work starts.
    If arrTransactionNums Is Nothing Then
      blnProcessTransaction = True
    Else
      For x = 0 To UBound(arrTransactionNums)
        If arrTransactionNums(x) = lngTransactionMessageNumber Then
          blnProcessTransaction = True
          Exit For
        End If
      Next
    End If

    If Not blnProcessTransaction Then
      If g_fLogAllTransactions Then
        objMessage.AppendLine("The current transaction number is not configured for import.  This transaction will be ignored")
        WriteAllThreadInfo(objMessage, objVelocity)
        objMessage = Nothing
      End If
      DecrementThreadCount()
      Exit Sub
    End If

    ' The PIV-I flag selects the identity key for every later step: the UUID UDF for PIV-I cards,
    ' the FASCN UDF set otherwise. This applies to the value check, the existing-user lookup and
    ' the cleanup after a failed ProcessNewUser.
    If blnPivIcardFound Then
      objMessage.AppendLine("This is a PIV-I card user!  fascn info is: " & strFascnData)
    Else
      objMessage.AppendLine("This is a PIV card user; fascn info is: " & strFascnData)
    End If

    If Not blnPivIcardFound Then
      ' Every configured FASCN UDF must carry a value; the first empty one aborts, because a
      ' lookup with a missing part could match the wrong user or none.
      For Each objUdf As CConfig.CFascnUDF In arrFascnUdf
        If objUdf.m_strValue = "" Then
          strError = "Unable to check current Velocity user's FASCN values; UDF value not loaded for UDF type '" & objUdf.FieldName & "'"
          WriteThreadAndVelocityEventError(objMessage, strError, strClientInfo, lngTransactionMessageNumber, strClientIP, objVelocity)
          objMessage = Nothing
          RaiseEvent NornetroUserRegistrationFailed(strClientIP, objPrintedInfo.m_strName, strError)
          DecrementThreadCount()
          Exit Sub
        End If
      Next
    Else
      ' PIV-I cards are identified by the single UUID UDF, which must hold a value before the
      ' lookup.
      If objUuidUdf.m_strValue = "" Then
        strError = "Unable to enroll for current Velocity user's UUID value; UDF value not loaded for UUID"
        WriteThreadAndVelocityEventError(objMessage, strError, strClientInfo, lngTransactionMessageNumber, strClientIP, objVelocity)
        objMessage = Nothing
        RaiseEvent NornetroUserRegistrationFailed(strClientIP, objPrintedInfo.m_strName, strError)
        DecrementThreadCount()
        Exit Sub
      End If
    End If

    Dim blnUserExists As Boolean
    Dim lngExistingUserId As Integer

    strUserName = ""
    If Not blnPivIcardFound Then
      ' Fills blnUserExists, the matching user id and strUserName by comparing the FASCN UDF
      ' values against stored users.
      If Not objVelocity.CheckUserWithUDFValues(arrFascnUdf, blnUserExists, lngExistingUserId, strUserName, strError, m_personalIDUnique) Then
        strError = "CheckUserWithUDFValues failed with error: " & strError
        WriteThreadAndVelocityEventError(objMessage, strError, strClientInfo, lngTransactionMessageNumber, strClientIP, objVelocity)
        RaiseEvent NornetroUserRegistrationFailed(strClientIP, objPrintedInfo.m_strName, strError)
        objMessage = Nothing
        DecrementThreadCount()
        Exit Sub
      End If

      ' With g_fUpdateExistingUserCerts on, an existing user falls through to the certificate
      ' checks and the update step further down. With it off, processing ends here as "already
      ' registered".
      If blnUserExists Then
        If g_fUpdateExistingUserCerts Then
          objMessage.AppendLine("Velocity user with id '" & lngExistingUserId & "' has matching FASCN UDF values for the current PIV card.  Matching FASCN users are found in velocity using the configured UDF values: " & GetFascnUdfsFieldNumbers(arrFascnUdf) & vbNewLine & "The UDF values found for the current PIV Card are: " & strFascnData)
        Else
          objMessage.AppendLine("Velocity user with id '" & lngExistingUserId & "' has matching FASCN UDF values for the current PIV card.  No action will be taken since this user has already been registered; Matching FASCN users are found in velocity using the configured UDF values: " & GetFascnUdfsFieldNumbers(arrFascnUdf) & vbNewLine & "The UDF values found for the current PIV Card are: " & strFascnData)
          WriteAllThreadInfo(objMessage, objVelocity)

          ' The event records the reader IP, the printed name and the matched user id.
          Dim objEvent As New CertSdk.CUnattendedEnrollmentEvent.CProcessedAlreadyRegisteredUserEvent("UnattenedEnrollment", strClientIP, objPrintedInfo.m_strName, lngExistingUserId)
          'Log NornetroUseralreadyRegistered event to velocity
          Dim strEvtError As String = ""
          ' The outcome is already decided, so a logging failure goes to the event log and the
          ' file log and the method still raises NornetroUserAlreadyRegistered.
          If Not LogExistingUserFoundToVelocity(objVelocity, objEvent, strEvtError) Then
            strEvtError = "LogExistingUserFoundToVelocity failed for client " & strClientInfo & "; " & strEvtError
            WriteToEventLog(strEvtError, EventLogEntryType.Error)
            WriteToLog(strEvtError & vbNewLine, True)
          End If
          objEvent = Nothing

          RaiseEvent NornetroUserAlreadyRegistered(strClientIP, objPrintedInfo.m_strName, lngExistingUserId)
          objMessage = Nothing
          DecrementThreadCount()
          Exit Sub
        End If
      End If
    Else
      ' PIV-I counterpart of the FASCN lookup, matching on the UUID UDF value alone.
      If Not objVelocity.CheckUserWithUuidUDFValue(objUuidUdf, blnUserExists, lngExistingUserId, strUserName, strError) Then
        strError = "CheckUserWithUuidUDFValue failed with error: " & strError
        WriteThreadAndVelocityEventError(objMessage, strError, strClientInfo, lngTransactionMessageNumber, strClientIP, objVelocity)
        RaiseEvent NornetroUserRegistrationFailed(strClientIP, objPrintedInfo.m_strName, strError)
        objMessage = Nothing
        DecrementThreadCount()
        Exit Sub
      End If

      ' Same split as the FASCN branch: update certificates later when the flag is on, otherwise
      ' report the user as already registered and stop.
      If blnUserExists Then
        If g_fUpdateExistingUserCerts Then
          objMessage.AppendLine("Velocity user with id '" & lngExistingUserId & "' has matching UUID UDF value for the current PIV-I card.  Matching UUID users are found in velocity using the configured UDF value: " & GetUuidUdfFieldNumber(objUuidUdf) & vbNewLine & "The UDF value found for the current PIV-I Card is: " & objUuidUdf.m_strValue)
        Else
          objMessage.AppendLine("Velocity user with id '" & lngExistingUserId & "' has matching UUID UDF value for the current PIV-I card.  No action will be taken since this user has already been registered; Matching UUID users are found in velocity using the configured UDF value: " & GetUuidUdfFieldNumber(objUuidUdf) & vbNewLine & "The UDF value found for the current PIV-I Card is: " & objUuidUdf.m_strValue)
          WriteAllThreadInfo(objMessage, objVelocity)

          Dim objEvent As New CertSdk.CUnattendedEnrollmentEvent.CProcessedAlreadyRegisteredUserEvent("UnattenedEnrollment", strClientIP, objPrintedInfo.m_strName, lngExistingUserId)
          'Log NornetroUseralreadyRegistered event to velocity
          Dim strEvtError As String = ""
          If Not LogExistingUserFoundToVelocity(objVelocity, objEvent, strEvtError) Then
            strEvtError = "LogExistingUserFoundToVelocity failed for client " & strClientInfo & "; " & strEvtError
            WriteToEventLog(strEvtError, EventLogEntryType.Error)
            WriteToLog(strEvtError & vbNewLine, True)
          End If
          objEvent = Nothing

          RaiseEvent NornetroUserAlreadyRegistered(strClientIP, objPrintedInfo.m_strName, lngExistingUserId)
          objMessage = Nothing
          DecrementThreadCount()
          Exit Sub
        End If
      End If
    End If

    ' Logging only; the creation itself happens after the certificate checks and the person-group
    ' lookup, so a failed check leaves no new user behind.
    If Not blnUserExists Then
      If Not blnPivIcardFound Then
        objMessage.AppendLine("User not found in Velocity for the current user!  New user will be created with first name '" & strUserFirstName & "' and last name '" & strUserLastName & "' with the following FASCN UDF values for the current PIV card: " & strFascnData)
      Else
        objMessage.AppendLine("User not found in Velocity for the current user!  New user will be created with first name '" & strUserFirstName & "' and last name '" & strUserLastName & "' with the following UUID UDF value for the current PIV-I card: " & objUuidUdf.m_strValue)
      End If
    End If

    ' Pass 1 handles the PIV certificate under g_fCheckPivCert, pass 2 the CARD certificate under
    ' g_fCheckCardCert. With PIV checking on and CARD off, only pass 1 validates, giving
    ' blnPivCardFound True and blnAuthCardFound False.
    For x = 1 To 2
      Dim blnCheckCert As Boolean = False
      Dim arrCert As Byte() = Nothing
      Dim strCertName As String = ""

      If x = 1 Then
        blnCheckCert = g_fCheckPivCert
        arrCert = arrPivCertData
        strCertName = "PIV"
      ElseIf x = 2 Then
        blnCheckCert = g_fCheckCardCert
        arrCert = arrCardCertData
        strCertName = "CARD"
      End If

      ' A skipped check leaves the matching found flag False, and that flag is what
      ' UpdateExistingUserCerts and ProcessNewUser receive.
      If blnCheckCert Then
        objMessage.AppendLine("About to check " & strCertName & " AuthCert certificate...")

        Dim strNewCertName As String = ""
        Dim strMessage As String = ""
        Dim enCertType As CCertFunctions.enCertMessageType
        Dim strCheckCertError As String = ""

        ' Corestreet ignores g_eCheckCertType. Evsator uses either OCSP with its list of URLs or
        ' SCVP with a single URL, and takes the timeout as a string.
        If g_eCheckCertApi = MyGlobals.enCheckCertApi.cmCorestreet Then
          ' Each validator fills strNewCertName, strMessage and enCertType; a False return is a
          ' call failure, kept apart from a certificate that validated as bad.
          If Not CCertFunctions.CheckCertWithCorestreet(GetCertValidatorFile(), arrCert, strNewCertName, strMessage, enCertType, strError) Then
            strCheckCertError = "CheckCertWithCorestreet failed with error: " & strError
          End If
        ElseIf g_eCheckCertApi = MyGlobals.enCheckCertApi.cmEvsator Then
          If g_eCheckCertType = MyGlobals.enCheckCertType.ctOcsp Then
            ' OCSP is given the configured list of responder URLs.
            If Not CEvsaTor.CheckCertWithOCSP(GetCertValidatorFile(), arrCert, g_strEvsatorLicense, g_arrEvsatorOcspUrls, strNewCertName, strMessage, enCertType, strError, CStr(g_intEvsatorTimeout)) Then
              strCheckCertError = "CheckCertWithOCSP failed with error: " & strError
            End If
          ElseIf g_eCheckCertType = MyGlobals.enCheckCertType.ctScvp Then
            ' SCVP is given one server URL.
            If Not CEvsaTor.CheckCertWithSCVP(GetCertValidatorFile(), arrCert, g_strEvsatorLicense, g_strEvsatorScvpUrl, strNewCertName, strMessage, enCertType, strError, CStr(g_intEvsatorTimeout)) Then
              strCheckCertError = "CheckCertWithSCVP failed with error: " & strError
            End If
          Else
            strCheckCertError = "Unexpected error: unrecognized CheckCertType value '" & g_eCheckCertType.ToString & "'"
          End If
        Else
          strCheckCertError = "Unexpected error: unrecognized CheckCertApi value '" & g_eCheckCertApi.ToString & "'"
        End If

        ' A validator call failure aborts the whole transaction. A CCertCheckErrorEvent is logged
        ' first, and if that logging fails its error is appended rather than hiding the original
        ' one.
        If strCheckCertError <> "" Then
          strError = "ERROR checking " & strCertName & " AuthCert certificate: " & strCheckCertError
          Dim strEvtError As String = ""
          If Not LogCheckCertErrorToVelocity(objVelocity, New CertSdk.CCertCheckEvent.CCertCheckErrorEvent("UnattenedEnrollment", strCheckCertError), strEvtError) Then
            strError &= vbNewLine & "LogCheckCertErrorToVelocity failed: " & strEvtError
          End If
          WriteThreadAndVelocityEventError(objMessage, strError, strClientInfo, lngTransactionMessageNumber, strClientIP, objVelocity)
          RaiseEvent NornetroUserRegistrationFailed(strClientIP, objPrintedInfo.m_strName, strError)
          objMessage = Nothing
          DecrementThreadCount()
          Exit Sub
        End If


        ' Only mtValidCert counts as a pass, and it is the only place blnPivCardFound or
        ' blnAuthCardFound becomes True.
        If enCertType = CCertFunctions.enCertMessageType.mtValidCert Then
          objMessage.AppendLine("Valid cert found with CertName='" & strNewCertName & "'!")
          If x = 1 Then
            blnPivCardFound = True
          ElseIf x = 2 Then
            blnAuthCardFound = True
          End If

          Dim strEvtError As String = ""
          ' Failing to log a valid-cert event is noted in the thread log but does not stop
          ' enrollment.
          If Not LogValidCertFoundToVelocity(objVelocity, New CertSdk.CCertCheckEvent.CValidCertEvent("UnattenedEnrollment", strCertName, strNewCertName), strEvtError) Then
            objMessage.AppendLine("ERROR!  LogValidCertFoundToVelocity failed with error: " & strEvtError)
          End If

        Else
          ' Any non-valid status rejects the transaction, even when the validator call itself
          ' succeeded.
          strError = "CheckCert did not return a valid cert status; CertName='" & strNewCertName & "'; CertMessageType='" & CCertFunctions.GetCertMessageTypeString(enCertType) & "'; CertMessage='" & strMessage & "'"
          'log error(s) in check cert to velocity
          Dim objEvent As CertSdk.CCertCheckEvent = Nothing
          ' mtInvalidCert maps to an invalid-cert event and mtCertError to an error event carrying
          ' the validator message; any other status is logged as a generic error.
          If enCertType = CCertFunctions.enCertMessageType.mtInvalidCert Then
            objEvent = New CertSdk.CCertCheckEvent.CInvalidCertEvent("UnattenedEnrollment", strCertName, strNewCertName)
          ElseIf enCertType = CCertFunctions.enCertMessageType.mtCertError Then
            objEvent = New CertSdk.CCertCheckEvent.CCertCheckErrorEvent("UnattenedEnrollment", "CheckCert returned error: " & strMessage)
          Else
            objEvent = New CertSdk.CCertCheckEvent.CCertCheckErrorEvent("UnattenedEnrollment", "valid cert status not returned")
          End If

          Dim strEvtError As String = ""
          If Not LogCertCheckEventToVelocity(objVelocity, objEvent, strEvtError) Then
            strError &= vbNewLine & "LogCertCheckEventToVelocity failed: " & strEvtError
          End If
          WriteThreadAndVelocityEventError(objMessage, strError, strClientInfo, lngTransactionMessageNumber, strClientIP, objVelocity)
          RaiseEvent NornetroUserRegistrationFailed(strClientIP, objPrintedInfo.m_strName, strError)
          objMessage = Nothing
          DecrementThreadCount()
          Exit Sub
        End If
      End If
    Next

    ' Existing users end here whichever way the flag is set; only users not found in the database
    ' continue to creation below.
    If blnUserExists Then
      If g_fUpdateExistingUserCerts Then
        Dim blnAuthCertUpdated As Boolean
        Dim blnCardCertUpdated As Boolean

        ' Only certificates whose found flag is True are candidates for update; the two output
        ' flags report which were actually written and are passed on in the success event.
        If Not UpdateExistingUserCerts(objVelocity, lngExistingUserId, arrPivCertData, arrCardCertData, blnPivCardFound, blnAuthCardFound, objMessage, strError, blnAuthCertUpdated, blnCardCertUpdated) Then
          strError = "UpdateExistingUserCerts failed with error: " & strError
          WriteNornetroThreadAndUpdateVelocityCertsEventError(objMessage, strError, strClientInfo, strClientIP, objVelocity)
          RaiseEvent NornetroUserAlreadyRegisteredCertUpdateFailed(strClientIP, objPrintedInfo.m_strName, lngExistingUserId, strError)
          objMessage = Nothing
          DecrementThreadCount()
          Exit Sub
        End If

        WriteAllThreadInfo(objMessage, objVelocity)

        ' Logged after the thread log is written; a failure to record this event goes to the event
        ' log and the file log and does not change the outcome.
        Dim objEvent As New CertSdk.CUnattendedEnrollmentEvent.CUpdateNornetroCertsSucceededEvent("UnattenedEnrollment", strClientIP, lngExistingUserId)

        Dim strEvtError As String = ""
        If Not LogEnrollmentEventToVelocity(objVelocity, objEvent, strEvtError) Then
          strEvtError = "LogEnrollmentEventToVelocity failed for client " & strClientInfo & "; " & strEvtError
          WriteToEventLog(strEvtError, EventLogEntryType.Error)
          WriteToLog(strEvtError & vbNewLine, True)
        End If
        objEvent = Nothing

        RaiseEvent NornetroUserAlreadyRegisteredCertsUpdated(strClientIP, objPrintedInfo.m_strName, lngExistingUserId, blnAuthCertUpdated, blnCardCertUpdated)
        objMessage = Nothing
        DecrementThreadCount()
        Exit Sub
      Else
        ' Existing users with the update flag off already returned as "already registered", so
        ' reaching here with the flag off is reported as unexpected.
        strError = "Unexpected error!  UpdateExistingUserCerts is turned off for existing user!"
        WriteThreadAndVelocityEventError(objMessage, strError, strClientInfo, lngTransactionMessageNumber, strClientIP, objVelocity)
        RaiseEvent NornetroUserRegistrationFailed(strClientIP, objPrintedInfo.m_strName, strError)
        objMessage = Nothing
        DecrementThreadCount()
        Exit Sub
      End If
    End If

    ' The group is resolved before SaveNewUser so that an unknown group name stops the transaction
    ' before any user record exists.
    Dim blnCheckPersonGroups As Boolean = False
    Dim lngPersonGroupId As Integer = -1

    If g_strNewUserPersonGroup <> "" Then
      objMessage.AppendLine("About to get id for new user person group '" & g_strNewUserPersonGroup & "'...")
      If Not objVelocity.GetPersonGroupId(g_strNewUserPersonGroup, lngPersonGroupId, strError) Then
        ' An empty strError with a False result means the lookup ran but found no such group,
        ' rather than a database failure.
        If strError = "" Then
          'lngPersonGroupId may still be -1
          strError = "PersonGroup with name '" & g_strNewUserPersonGroup & "' was not found in Velocity"
        Else
          strError = "GetPersonGroupId failed with error: " & strError
        End If
        WriteThreadAndVelocityEventError(objMessage, strError, strClientInfo, lngTransactionMessageNumber, strClientIP, objVelocity)
        RaiseEvent NornetroUserRegistrationFailed(strClientIP, objPrintedInfo.m_strName, strError)
        objMessage = Nothing
        DecrementThreadCount()
        Exit Sub
      Else
        objMessage.AppendLine("ID: '" & lngPersonGroupId & "' was found for person group '" & g_strNewUserPersonGroup & "'")
        'lngPersonGroupId has a valid value now
        blnCheckPersonGroups = True
      End If
    Else
      objMessage.AppendLine("New user will NOT be added to a person group!")
    End If

    Dim lngNewUserId As Integer

    ' The new id is copied into lngExistingUserId, so every step below, including the cleanup and
    ' events, addresses the newly created user through that variable.
    If Not SaveNewUser(objVelocity, strUserFirstName, strUserLastName, objMessage, lngNewUserId, strError) Then
      strError = "SaveNewUser failed with error: " & strError
      WriteThreadAndVelocityEventError(objMessage, strError, strClientInfo, lngTransactionMessageNumber, strClientIP, objVelocity)
      RaiseEvent NornetroUserRegistrationFailed(strClientIP, objPrintedInfo.m_strName, strError)
      objMessage = Nothing
      DecrementThreadCount()
      Exit Sub
    Else
      lngExistingUserId = lngNewUserId
    End If

    If blnCheckPersonGroups Then
      ' Connection details come from objVelocity's server, database and app-role fields rather
      ' than from the objVelocity instance itself.
      If Not CertSdk.CApi.AddUserToPersonGroup(objVelocity.m_strSqlServerName, objVelocity.m_strDbName, objVelocity.m_strAppRolePassword, lngNewUserId, lngPersonGroupId, strError) Then
        strError = "AddUserToPersonGroup failed with error: " & strError
        WriteThreadAndVelocityEventError(objMessage, strError, strClientInfo, lngTransactionMessageNumber, strClientIP, objVelocity)
        RaiseEvent NornetroUserRegistrationFailed(strClientIP, objPrintedInfo.m_strName, strError)
        objMessage = Nothing
        DecrementThreadCount()
        Exit Sub
      Else
        objMessage.AppendLine("Successfully added user with id '" & lngNewUserId & "' to person group id '" & lngPersonGroupId & "'")
      End If
    End If


    Dim blnUserRegistered As Boolean = False
    Dim blnProcessCredential As Boolean
    Dim lngCredentialId As Integer

    ' ProcessNewUser receives objPrintedInfo loaded by LoadPivData.
    If Not ProcessNewUser(objVelocity, lngExistingUserId, arrFascnUdf, blnPivIcardFound, objUuidUdf, objPhoto, arrPivCertData, arrCardCertData, blnPivCardFound, blnAuthCardFound, objMessage, blnProcessCredential, lngCredentialId, strError, objPrintedInfo) Then
      ' Cleanup clears the identifying UDF values so the next transaction for this card is not
      ' treated as an existing user. Cleanup failures are only appended as warnings, and the
      ' transaction is still reported as failed.
      strError = "ProcessNewUser failed with error: " & strError
      Dim strClearError As String = ""
      If Not blnPivIcardFound Then
        If Not ClearFascnUdfs(objVelocity, lngExistingUserId, arrFascnUdf, strClearError) Then
          strError &= vbNewLine & "WARNING: ClearFascnUdfs failed with error: " & strClearError & "; this user may not be able to be processed until the FASCN values are cleared manually"
        End If
      Else
        If Not ClearUuidUdf(objVelocity, lngExistingUserId, objUuidUdf, strClearError) Then
          strError &= vbNewLine & "WARNING: ClearUuidUdf failed with error: " & strClearError & "; this user may not be able to be processed until the UUID value is cleared manually"
        End If
      End If
      ' blnProcessCredential signals that ProcessNewUser created a credential before failing;
      ' lngCredentialId names it for deletion.
      If blnProcessCredential Then
        Dim strDeleteError As String = ""
        With objVelocity
          If Not CertSdk.CApi.DeleteCredential(.m_strSqlServerName, .m_strDbName, .m_strAppRolePassword, lngExistingUserId, lngCredentialId, strDeleteError) Then
            strError &= vbNewLine & "WARNING: DeleteCredential failed for incompletely created credential with error: " & strDeleteError & "; this user may not be able to be processed until this credential is deleted manually"
          End If
        End With
      End If
      WriteThreadAndVelocityEventError(objMessage, strError, strClientInfo, lngTransactionMessageNumber, strClientIP, objVelocity)
      RaiseEvent NornetroUserRegistrationFailed(strClientIP, objPrintedInfo.m_strName, strError)
      objMessage = Nothing
      DecrementThreadCount()
      Exit Sub
    End If

    objMessage.AppendLine("Velocity user successfully processed with host user id '" & lngExistingUserId & "'")

    ' Reached only after ProcessNewUser succeeded; the success event at the end depends on this
    ' flag.
    blnUserRegistered = True

    ' PAM enrollment needs the PIV certificate bytes; without them, or if enrollment fails, the
    ' transaction is reported as a registration failure even though the user now exists.
    If g_fDoPamEnrollment Then
      objMessage.AppendLine("About to enroll AuthCert certificate as a PAM credential...")

      Dim strPamBadgeId As String = ""

      If arrPivCertData Is Nothing Then
        strError = "PIV Cert data is NULL, unable to enroll PAM credential!"
        WriteThreadAndVelocityEventError(objMessage, strError, strClientInfo, lngTransactionMessageNumber, strClientIP, objVelocity)
        RaiseEvent NornetroUserRegistrationFailed(strClientIP, objPrintedInfo.m_strName, strError)
        objMessage = Nothing
        DecrementThreadCount()
        Exit Sub
      End If

      If Not EnrollPamCredential(lngExistingUserId, objVelocity, arrPivCertData, arrFascnUdf, strPamBadgeId, objMessage, strError) Then
        strError = "EnrollPamCredential failed with error: " & strError
        WriteThreadAndVelocityEventError(objMessage, strError, strClientInfo, lngTransactionMessageNumber, strClientIP, objVelocity)
        RaiseEvent NornetroUserRegistrationFailed(strClientIP, objPrintedInfo.m_strName, strError)
        objMessage = Nothing
        DecrementThreadCount()
        Exit Sub
      End If

      objMessage.AppendLine("Successfully enrolled PAM credential with badge id '" & strPamBadgeId & "'")
    End If

    ' Writes the accumulated log once, after all steps succeeded, before the success event is
    ' logged and raised.
    WriteAllThreadInfo(objMessage, objVelocity)


    If blnUserRegistered Then
      Dim strEvtError As String = ""
      ' The event carries the new user id and the credential id returned by ProcessNewUser.
      Dim objEvent As New CertSdk.CUnattendedEnrollmentEvent.CRegistrationSucceededEvent("UnattenedEnrollment", strClientIP, objPrintedInfo.m_strName, lngExistingUserId, lngCredentialId)
      'log NornetroUserRegistered event to velocity
      If Not LogUserRegisteredToVelocity(objVelocity, objEvent, strEvtError) Then
        strEvtError = "LogUserRegisteredToVelocity failed for client " & strClientInfo & "; " & strEvtError
        WriteToEventLog(strEvtError, EventLogEntryType.Error)
        WriteToLog(strEvtError & vbNewLine, True)
      End If
      objEvent = Nothing
      RaiseEvent NornetroUserRegistered(strClientIP, objPrintedInfo.m_strName, lngExistingUserId, lngCredentialId)
    End If
    objMessage = Nothing
    DecrementThreadCount()

  End Sub

  ''' <summary>
  ''' Formats the UUID UDF slot for log text; for m_lngUdf = 7 it returns "UUID=UDF#7", and for
  ''' Nothing it returns "".
  ''' </summary>
  Private Function GetUuidUdfFieldNumber(ByVal objUdf As CConfig.CUuidUDF) As String
    If objUdf Is Nothing Then Return ""
    Return "UUID=UDF#" & objUdf.m_lngUdf
  End Function

#End Region

End Class
