' Handles requests raised by an enrollment listener object and runs the service's startup and
' shutdown sequence. FRTC check requests are handled on the event's own thread: they validate card
' data, record each check as a validation event in a database batch, build an XML ServerResponse
' and send it back. Validate-cert, update-cert and enrollment requests each start a new thread and
' hand it a Collection of positional parameters, including a fresh CDb. RunService resets the
' shared fields, calls DoInit, starts both listeners, logs a startup summary, loops in Run, then
' waits for worker threads before DoTerminate. The FRTC handler keeps its per-request database
' object, batch id, card id and UUID in instance fields rather than locals.
Imports Microsoft.Win32
Imports AlveZa
Imports System.Threading
Imports System.Text
Imports VelocityCertCheck
Imports VelConfig
Imports System.Security
Imports EnrollListener
Imports System.Configuration
Imports System.ServiceModel.Configuration
Imports System.Xml
Imports PamSdk.Extensions

Partial Friend Class ServiceFunctions
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind to its events; RunService stops it and
    ''' drops the reference before creating a new one.
    ''' </summary>
    Private WithEvents m_objListener As EnrollListener.EnrollmentListener
    Private m_docConfig As XmlDocument = Nothing
    Private m_arrMessageNumbers() As Long = Nothing
    ''' <summary>
    ''' Shared source for the per-thread FASCN UDF values given to update-cert and enrollment
    ''' threads; RunService replaces it with an empty table.
    ''' </summary>
    Private m_htFascnUdfs As New Hashtable
    Private m_objUuidUdf As AlveZa.CConfig.CUuidUDF = Nothing
    ''' <summary>
    ''' Only reset and reported in the startup summary here; its value selects which PIV-I detection
    ''' wording is logged.
    ''' </summary>
    Private m_fCheckPivIAgencyCodeOnly As Boolean = False

    ''' <summary>
    ''' GetDbObject reads this field and the three that follow: server, database, app role and app
    ''' role password. RunService clears all of them before DoInit.
    ''' </summary>
    Private m_strConn As String = ""
    Private m_strDb As String = ""
    Private m_strSqlServer As String = ""
    Private m_strAppRole As String = ""
    Private m_strAppRolePassword As String = ""
    Const EOM_CHAR As Char = Chr(1)

    ''' <summary>
    ''' When True, RunService skips StartListener, and the summary says the primary port is not
    ''' listened on; the cert check listener still starts.
    ''' </summary>
    Private m_fIgnoreEnrollmentListener As Boolean = False

    ''' <summary>
    ''' Set True by every FRTC request; nothing here sets it back to False, including RunService.
    ''' </summary>
    Private m_fVelocityConnector As Boolean = False
    Const DEFAULT_PIVI_SYSTEM_CODE As String = "9999"
    Const DEFAULT_PIVI_AGENCY_CODE As String = "9999"
    Const DEFAULT_PIVI_CREDENTIAL_NUMBER As String = "999999"
    ''' <summary>
    ''' The FRTC handler reads these after FRTC_Checks; when m_bPIVCert or m_bCACCert is False, that
    ''' certificate is reported as not present and the request fails.
    ''' </summary>
    Private m_bPIVCert As Boolean = False
    Private m_bCACCert As Boolean = False
    Private m_bChuid As Boolean = False
    Private m_bPhoto As Boolean = False
    Private m_bSecObj As Boolean = False
    Private m_bFingerPrint As Boolean = False
    Private m_bVelocityDBMode As Boolean = False
    ''' <summary>
    ''' Card id written with every validation event; the FRTC handler sets it from the request id.
    ''' </summary>
    Private m_CardID As String

    ''' <summary>
    ''' Batch id from StartValidationLog, or 0 when starting the batch throws; used for every event
    ''' insert and for StopValidationLog.
    ''' </summary>
    Private m_BatchID As Integer = 0

    ''' <summary>
    ''' Replaced with a new CDb at the start of each FRTC request.
    ''' </summary>
    Private m_DB As CDb

    ' PIV-I specific variables
    Private m_UUID As String = "0"
    ''' <summary>
    ''' Selects the CardType text in the General node: True gives "PIV", False gives "PIV-I".
    ''' </summary>
    Private m_IsPIV As Boolean



    ''' <summary>
    ''' Runs every FRTC check for one card request and always ends by sending a response to the
    ''' client, even after exceptions. Failure reasons collect in strError and become the Fail
    ''' description. Exception text collects in strExceptionError and is sent as the error argument.
    ''' </summary>
    Private Sub m_objListener_OnFRTCChecks(ByVal iClient As Integer, ByVal cardinfo As ICardInfo) Handles m_objListener.OnFRTCChecks
        m_fVelocityConnector = True
        ' The response is ServerResponse, holding General, FRTC and one node per certificate
        ' check; the root joins the document only near the end, so an exception before then leaves
        ' OuterXml empty.
        Dim docResponse = New XmlDocument()
        Dim ndResponse = docResponse.CreateElement("ServerResponse")

        Dim ndGeneral = docResponse.CreateElement("General")
        Dim ndFRTC = docResponse.CreateElement("FRTC")
        Dim strError As String = ""
        Dim strExceptionError As String = ""
        ' Handed to EngValidateCert; afterwards its certMessageType attribute supplies the Result
        ' and its inner text the Description.
        Dim ndCurrentProcessor As XmlNode = Nothing

        Dim strDebug As String = ""
        m_DB = GetDbObject() 'use seperate instance per thread
        Dim bRetStatus As Boolean
        Dim strLogToReturn As String = ""
        Log("------------------Start Processing RequestID [" & cardinfo.RequestId & "]--------------------", enLogLevels.logINFO, 0)

        m_UUID = cardinfo.RequestId
        ' A missing profile id is replaced by 0 before the config read and the batch start use it.
        If cardinfo.CardProfileID = "" Then cardinfo.CardProfileID = 0

        ' The result is only logged; a failed config read does not stop the checks.
        bRetStatus = m_DB.ReadVelocityConfig(strDebug, cardinfo.CardProfileID)

        Log("Read FRTC Options result= " & bRetStatus & "  " & strDebug, enLogLevels.logDEBUG, 0)

        Try
            ' A failure to start the batch is logged and processing continues, so the events below
            ' use batch id 0.
            m_BatchID = m_DB.StartValidationLog(cardinfo.CardProfileID, cardinfo.OperatorName, cardinfo.WorkstationName)
            Log("StartValidationLog  BatchID=" & m_BatchID, enLogLevels.logDEBUG, 0)
        Catch ex As Exception
            Log("Error starting batch=" & ex.Message, enLogLevels.logERROR, 0)
            m_BatchID = 0
        End Try
        m_CardID = cardinfo.RequestId
        Try
            ndResponse.AppendChild(ndGeneral)
            ndResponse.AppendChild(ndFRTC)

            ' FRTC_Checks fills the FRTC node; a False return adds only a generic reason, and the
            ' detailed results stay in that node.
            If FRTC_Checks(ndFRTC, cardinfo.PAK_Certificate, cardinfo.CAK_Certificate, cardinfo.CHUIDContainer_base64, cardinfo.FacialImageBuffer_base64, cardinfo.SecurityObject_base64, cardinfo.CardProfileID, cardinfo.FingerPrintsObject_base64) = False Then
                strError &= "One or more of the FRTC Checks failed. "
            End If

            Log("[ChallengeResponseValidator]", enLogLevels.logDEBUG, 0)
            ' Example: "Challenge|Required|FAIL|bad signature" splits into four parts, so UBound
            ' is 3 and the event is inserted; LCase turns "FAIL" into "fail", adding "Card
            ' challenge response failed: bad signature ".
            Dim arrSubStrings As String() = Split(cardinfo.CardChallengeResult, "|")
            Log("Challenge Data=" & cardinfo.CardChallengeResult, enLogLevels.logDEBUG, 1)

            ' UBound of 3 means exactly four fields: name, option, result and description. A "fail"
            ' result, or a result given with any other count, adds to strError and so fails the
            ' request; a request without a challenge result records nothing.
            If UBound(arrSubStrings) = 3 Then
                m_DB.InsertValidationEvent(m_BatchID, arrSubStrings(0), arrSubStrings(1), arrSubStrings(2), arrSubStrings(3), m_CardID)
                If LCase(arrSubStrings(2)) = "fail" Then strError &= "Card challenge response failed: " & arrSubStrings(3) & " "
            ElseIf cardinfo.CardChallengeResult <> "" Then
                strError &= "Card challenge response result is malformed "
            End If


            Try
                If m_bPIVCert Then
                    Log("[PIVCertificateValidator]", enLogLevels.logINFO, 0)
                    ' The PAK certificate arrives as base64; bad base64 throws, and the catch
                    ' below records both an exception message and a failure reason.
                    If (EngValidateCert(Convert.FromBase64String(cardinfo.PAK_Certificate), ndCurrentProcessor, strDebug, cardinfo.CardProfileID, g_FrtcOptions.PAKPolicy, g_FrtcOptions.PAKEKU) = False) Then
                        strError &= strDebug
                    End If
                    ' The same option, result and description go into the response node, the
                    ' validation event and the log line, so all three stay consistent.
                    Dim xmlNode As XmlNode = docResponse.CreateElement("PAKCertCheck")
                    SetNodeValueInnerText(xmlNode, "Option", getFrtcOptionText(g_FrtcOptions.PAKCertCheck))
                    SetNodeValueInnerText(xmlNode, "Result", ndCurrentProcessor.Attributes.ItemOf("certMessageType").InnerText)
                    SetNodeValueInnerText(xmlNode, "Description", ndCurrentProcessor.InnerText)
                    m_DB.InsertValidationEvent(m_BatchID, "PAKCertCheck", getFrtcOptionText(g_FrtcOptions.PAKCertCheck), ndCurrentProcessor.Attributes.ItemOf("certMessageType").InnerText, ndCurrentProcessor.InnerText, m_CardID)

                    Log(String.Format("Result PIVCertificateValidator:  Option=[{0}]  Result=[{1}]  Description=[{2}]", getFrtcOptionText(g_FrtcOptions.PAKCertCheck), ndCurrentProcessor.Attributes.ItemOf("certMessageType").InnerText, ndCurrentProcessor.InnerText), enLogLevels.logINFO, 1)
                    ndResponse.AppendChild(xmlNode)
                Else
                    strError &= "PAK cert is not present "
                End If
            Catch ex As Exception
                ' The exception text goes to the client's error argument, while the separate
                ' reason still turns the overall result to Fail.
                strExceptionError &= "Exception Validating PIV Cert: " & ex.Message
                strError &= "PAK cert could not be validated "
            End Try


            Try
                If m_bCACCert Then
                    Log("[CAKCertificateValidator]", enLogLevels.logINFO, 0)

                    ' Cleared so the CAK check's processor node and debug text are not mixed with
                    ' what the PAK check left behind.
                    ndCurrentProcessor = Nothing
                    strDebug = ""

                    ' Same flow as the PAK check, using the CAK certificate and the CAK policy and
                    ' EKU options.
                    If (EngValidateCert(Convert.FromBase64String(cardinfo.CAK_Certificate), ndCurrentProcessor, strDebug, cardinfo.CardProfileID, g_FrtcOptions.CAKPolicy, g_FrtcOptions.CAKEKU) = False) Then
                        strError &= strDebug
                    End If
                    Log("Debug Info:" & strDebug, enLogLevels.logDEBUG, 3)
                    Dim xmlNode As XmlNode = docResponse.CreateElement("CAKCertCheck")
                    SetNodeValueInnerText(xmlNode, "Option", getFrtcOptionText(g_FrtcOptions.CAKCertCheck))
                    SetNodeValueInnerText(xmlNode, "Result", ndCurrentProcessor.Attributes.ItemOf("certMessageType").InnerText)
                    SetNodeValueInnerText(xmlNode, "Description", ndCurrentProcessor.InnerText)
                    m_DB.InsertValidationEvent(m_BatchID, "CAKCertCheck", getFrtcOptionText(g_FrtcOptions.CAKCertCheck), ndCurrentProcessor.Attributes.ItemOf("certMessageType").InnerText, ndCurrentProcessor.InnerText, m_CardID)

                    Log(String.Format("Result CAKCertificateValidator:  Option=[{0}]  Result=[{1}]  Description=[{2}]", getFrtcOptionText(g_FrtcOptions.CAKCertCheck), ndCurrentProcessor.Attributes.ItemOf("certMessageType").InnerText, ndCurrentProcessor.InnerText), enLogLevels.logINFO, 1)
                    ndResponse.AppendChild(xmlNode)
                Else
                    strError &= "CAK cert is not present "
                End If
            Catch ex As Exception
                strExceptionError &= "Exception Validating CAK Cert: " & ex.Message
                strError &= "CAK cert could not be validated "
            End Try


            Try

                ' The General node carries request id, card type, UUID, and the overall result and
                ' description.
                SetNodeValueInnerText(ndGeneral, "RequestID", cardinfo.RequestId)
                SetNodeValueInnerText(ndGeneral, "CardType", IIf(m_IsPIV = True, "PIV", "PIV-I"))
                SetNodeValueInnerText(ndGeneral, "UUID", m_UUID)
                ' Pass only when no check, challenge parse or exception added a reason; otherwise
                ' the concatenated reasons become the description.
                If (strError = "") Then
                    SetNodeValueInnerText(ndGeneral, "Result", "Pass")
                    SetNodeValueInnerText(ndGeneral, "Description", "All checks have passed validation")
                    strLogToReturn = String.Format("------------------Finished Processing RequestID [{0}] result is PASS, All checks have passed validation ------------------", cardinfo.RequestId)
                Else
                    SetNodeValueInnerText(ndGeneral, "Result", "Fail")
                    SetNodeValueInnerText(ndGeneral, "Description", strError)
                    strLogToReturn = String.Format("------------------Finished Processing RequestID [{0}] result is FAIL, {1} ------------------", cardinfo.RequestId, strError)
                End If

                ' Appended last, so the client receives a populated response only if the General
                ' node was built without an exception.
                docResponse.AppendChild(ndResponse)
            Catch ex As Exception
                strExceptionError &= "Exception creating General node: " & ex.Message
            End Try
        Catch ex As Exception
            strExceptionError &= ex.Message
        End Try
        Try
            ' Runs whether or not the checks threw, closing the batch, which is 0 if
            ' StartValidationLog failed; a failure here is only logged.
            m_DB.StopValidationLog(m_BatchID)
        Catch ex As Exception
            Log("Exception upating stop time for transaction:" & ex.Message, enLogLevels.logERROR, 0)
        End Try
        If (strExceptionError <> "") Then
            Log("General Error: " & strExceptionError, enLogLevels.logERROR, 0)
        End If

        Log("Response=" & docResponse.OuterXml, enLogLevels.logDEBUG, 0)
        Log(strLogToReturn, enLogLevels.logINFO, 0)

        WriteToLog("", True)
        ' Sent in every case; when the root was never appended, the XML argument is the empty
        ' OuterXml and strExceptionError explains why.
        m_objListener.SendFRTCChecksResponse(iClient, cardinfo.RequestId, strExceptionError, docResponse.OuterXml)

    End Sub

    ''' <summary>
    ''' OnValidateCertification event.  Attempt to obtain a thread for
    ''' ValidateCerts and pass all info to the sub
    ''' NOTE: ValidateCerts will create it's own CConfig object
    ''' </summary>
    Private Sub m_objListener_OnValidateCertification(ByVal iClient As Integer, ByVal person As IPersonInfo) Handles m_objListener.OnValidateCertification
        ' Starts a worker for a validate-cert request. The Collection order is client id, person,
        ' the thread itself, then a new CDb. This differs from the update and enrollment handlers,
        ' where the thread comes last, and each order must match what its worker reads by
        ' position.
        Dim thrdValidateCerts = New Thread(AddressOf ProcessValidateCerts)
        Dim colParams = New Collection
        ' Complex so that the thread can know what to work on
        colParams.Add(iClient)
        colParams.Add(person)
        colParams.Add(thrdValidateCerts)
        'creating new db object for every new thread
        'since this will run as thread, the previous instance was shared across all threads
        'now new db instance is created every time new thread comes which will solve the race condition problem
        colParams.Add(GetDbObject())
        thrdValidateCerts.Start(colParams)
        ' Clearing the locals does not affect the running thread, which keeps its own reference
        ' through the Collection it was started with.
        colParams = Nothing
        thrdValidateCerts = Nothing
    End Sub


    ''' <summary>
    ''' OnUpdateCerts event.  Attemp to obtain a thread for
    ''' UpdateCerts and pass all the info to the sub
    ''' NOTE: UpdateCerts will create it's own CConfig object
    ''' </summary>
    Private Sub m_objListener_OnUpdateCerts(ByVal iClient As Integer, ByVal person As IPersonInfo) Handles m_objListener.OnUpdateCerts
        ' Starts a worker for an update-cert request. The Collection order is client id, person,
        ' FASCN UDFs, UUID UDF, a new CDb, then the thread.
        Dim thrdUpdateCerts = New Thread(AddressOf ProcessUpdateCerts)
        Dim colParams = New Collection
        ' Complex so that the thread can know what to work on
        colParams.Add(iClient)
        colParams.Add(person)
        ' Per-thread values come from the shared m_htFascnUdfs and m_objUuidUdf through the helper
        ' calls rather than being passed directly.
        colParams.Add(GetFascnUdfsForNewThread(m_htFascnUdfs)) ' Array of CFascnUDF()
        colParams.Add(GetUuidUdfForNewThread(m_objUuidUdf))
        'creating new db object for every new thread
        'since this will run as thread, the previous instance was shared across all threads
        'now new db instance is created every time new thread comes which will solve the race condition problem
        colParams.Add(GetDbObject())
        colParams.Add(thrdUpdateCerts)
        thrdUpdateCerts.Start(colParams)
        colParams = Nothing
        thrdUpdateCerts = Nothing
    End Sub


    ''' <summary>
    ''' OnEnrollment event.  Attempt to obtain a thread for
    ''' ProcessEnrollment and pass all info to the sub
    ''' </summary>
    Private Sub m_objListener_OnEnrollment(ByVal clientId As Integer, ByVal person As IPersonInfo) Handles m_objListener.OnEnrollment
        ' Starts an enrollment worker using the same parameter order as the update-cert handler:
        ' client id, person, FASCN UDFs, UUID UDF, CDb, thread.
        Dim thrdProcessEnrollment = New Thread(AddressOf ProcessEnrollmentForUI)
        Dim colParams = New Collection
        ' Complex so that the thread can know what to work on
        colParams.Add(clientId)
        colParams.Add(person)
        colParams.Add(GetFascnUdfsForNewThread(m_htFascnUdfs)) ' Array of CFascnUDF()
        colParams.Add(GetUuidUdfForNewThread(m_objUuidUdf))
        'creating new db object for every new thread
        'since this will run as thread, the previous instance was shared across all threads
        'now new db instance is created every time new thread comes which will solve the race condition problem
        colParams.Add(GetDbObject())
        colParams.Add(thrdProcessEnrollment)
        thrdProcessEnrollment.Start(colParams)
        colParams = Nothing
        thrdProcessEnrollment = Nothing
    End Sub

    ''' <summary>
    ''' Startup routine for the service
    ''' </summary>
    Public Sub RunService()

        ' The handler is added each time RunService runs.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CatchUnhandledDomainException

        ' Re-initialize required global objects
        m_arrMessageNumbers = Nothing
        m_docConfig = Nothing
        m_htFascnUdfs = New Hashtable
        m_objUuidUdf = Nothing
        m_fCheckPivIAgencyCodeOnly = False
        m_strConn = ""
        m_strDb = ""
        m_strSqlServer = ""
        m_strAppRole = ""
        m_strAppRolePassword = ""
        ' The old listener is stopped before its reference is dropped, so a restart does not leave
        ' it listening.
        If (m_objListener IsNot Nothing) Then
            StopListener()
        End If
        m_objListener = Nothing
        m_fIgnoreEnrollmentListener = False
        Dim strError As String = ""

        Dim objInitInfo As CInitInfo            ' need to communicate with server info
        Dim strConfigInfo As StringBuilder = Nothing

        ' Start the engine
        ' Initialize DB, Certificates Validation and
        ' Read the configuration info from the config file or DB (OLEDB, NORNETRO)
        If (DoInit(strConfigInfo, strError) = False) Then
            ' Failed
            WriteToEventLog("DoInit failed with error: " & strError, EventLogEntryType.Error)
            ' On DoInit failure the error goes to the event log and the file log, resources are
            ' released, a failed CInitInfo is reported, and Run is never reached.
            WriteToLog("DoInit failed with error: " & strError, True)
            DoTerminate()
            objInitInfo = New CInitInfo(False, ("DoInit failed with error: " & strError))
            SetInitInfo(False, objInitInfo)
            Exit Sub
        End If

        ' Start certcheck tcp port listener...
        Dim thrdCertCheckListener As New Thread(AddressOf StartCertCheckListener)
        ' The cert check listener starts regardless of m_fIgnoreEnrollmentListener, and only
        ' once StartListener below has not failed.

        ' Start State Control and Communication
        If (m_fIgnoreEnrollmentListener = False) Then        ' Do not start the listener if configured not to
            ' On listener failure the same cleanup and failure report happen, before the cert
            ' check thread has been started.
            If (StartListener(strError) = False) Then
                ' Failed
                strError = "StartListener failed with error: " & strError
                WriteToEventLog(strError, EventLogEntryType.Error)
                WriteToLog("StartListener failed with error: " & strError, True)
                DoTerminate()
                objInitInfo = New CInitInfo(False, strError)
                SetInitInfo(False, objInitInfo)
                Exit Sub
            End If
        End If
        ' The cert check listener runs on its own thread while this thread goes on to the summary
        ' and Run.
        thrdCertCheckListener.Start()

        Dim sb As StringBuilder = New StringBuilder()

        With sb
            .AppendLine("Torvodor EnrollmentListener Process started successfully")
            If (m_fIgnoreEnrollmentListener = True) Then
                .AppendLine("EnrollmentListener will NOT listen on primary port")
            Else
                .AppendLine("EnrollmentListener configuration is IP: '" & g_strIP & "', on port: '" & g_intPort & "'")
            End If
            ' A port of zero or less is treated as not configured, and cert check traffic is
            ' reported as unhandled.
            If g_intCertCheckPort <= 0 Then
                .AppendLine("CheckCert port is not configured!  CertCheck traffic will not be processed")
            Else
                .AppendLine("CheckCert listener configuration is IP: '" & g_strIP & "', on port: '" & g_intCertCheckPort & "'")
            End If
            If m_fCheckPivIAgencyCodeOnly = True Then
                .AppendLine("PIV-I cards will be determined by checking AgencyCode ONLY")
            Else
                .AppendLine("PIV-I cards will be determined by checking AgencyCode, SystemCode and CredentialNumber values")
            End If
            Dim strEnrollmentCertChecksMode As String = ""
            If g_fDoEnrollmentCertChecks = True Then
                strEnrollmentCertChecksMode = "ON"
            Else
                strEnrollmentCertChecksMode = "OFF"
            End If
            .AppendLine("Cert checks during enrollment is turned: " & strEnrollmentCertChecksMode)
            Dim strCertApiName As String = ""
            ' If the API setting matches neither enum value, the name is logged as blank.
            If g_eCheckCertApi = enCheckCertApi.cmCorestreet Then
                strCertApiName = "CORESTREET"
            ElseIf g_eCheckCertApi = enCheckCertApi.cmEvsator Then
                strCertApiName = "EVSATOR"
            End If
            .AppendLine("CheckCert API is: '" & strCertApiName & "'")
            If g_eCheckCertApi = enCheckCertApi.cmEvsator Then
                .AppendLine("Evsator SystemId is: '" & g_strEvsatorSystemId & "'")
                .AppendLine("Evsator CertCheck timeout is: '" & g_intEvsatorTimeout & "'")
                If g_eCheckCertType = enCheckCertType.ctScvp Then
                    .AppendLine("Evsator CheckCert type is: 'SCVP'")
                    .AppendLine("Evsator SCVP Url is: '" & g_strEvsatorScvpUrl & "'")
                ElseIf g_eCheckCertType = enCheckCertType.ctOcsp Then
                    .AppendLine("Evsator CheckCert type is: 'OCSP'")
                    .AppendLine("Evsator OCSP Urls are: " & GetEvsatorOcspUrlString())
                ElseIf g_eCheckCertType = enCheckCertType.ctCPV Then
                    .AppendLine("Evsator CheckCert type is: 'CPV'")
                End If
            End If

            .AppendLine("CheckCert assembly file path is: '" & g_strCertValidatorAssemblyPath & "CertValidator.dll'")

            ' Get current Evsator API file version info 
            Dim strFileVersion As String = ""
            Dim strErrorMessage As String = ""
            If GetEvsatorVersionInfo(strFileVersion, strErrorMessage) = False Then
                .AppendLine("GetEvsatorVersionInfo failed with error: " & strErrorMessage)
            Else
                .AppendLine("Evsator API version is: " & strFileVersion)
            End If

            ' Get current SDK EvsatorServer application file version info 
            If GetSdkVersionInfo(strFileVersion, strErrorMessage) = False Then
                .AppendLine("GetSdkVersionInfo failed with error: " & strErrorMessage)
            Else
                .AppendLine("Velocity Adapter version is: " & strFileVersion)
            End If

            ' Get current EMSupport file version info 
            If GetEMSupportVersionInfo(strFileVersion, strErrorMessage) = False Then
                .AppendLine("GetEMSupportVersionInfo failed with error: " & strErrorMessage)
            Else
                .AppendLine("TorvodorEMSupport version is: " & strFileVersion)
            End If

            ' Get current EnrollListener version info 
            If GetEnrollListenerVersionInfo(strFileVersion, strErrorMessage) = False Then
                .AppendLine("GetEnrollListenerVersionInfo failed with error: " & strErrorMessage)
            Else
                .AppendLine("EnrollListener version is: " & strFileVersion)
            End If
            .AppendLine("AuthCert data will be saved to UserCertificates table when enrolling users")

            ' Endpoint details are gathered only when PAM enrollment is on, so the client config
            ' section is read only in that case.
            If g_fDoPamEnrollment = True Then
                .AppendLine("PAM enrollment is turned ON")
                .Append(GetPamApiEndpointsLogInfo())
            Else
                .AppendLine("PAM enrollment is turned OFF")
            End If

            ' Lists the UI configuration fields DoInit reported, and only when there are any.
            If strConfigInfo.ToString <> "" Then
                .AppendLine("The following configuration fields were set for the Enrollment UI:")
                .Append(strConfigInfo.ToString())
            End If

            ' A positive maximum log size is logged with the backup count; zero or less is
            ' reported as not set.
            If g_lngMaxLogFileSize > 0 Then
                .AppendLine("Max Log Size = " & g_lngMaxLogFileSize & " MB, Log Backup Count  = " & g_lngMaxBackupLogFiles)
            Else
                .AppendLine("Max Log Size is not set")
            End If
        End With

        WriteToLog(sb.ToString(), True)
        WriteToEventLog(sb.ToString(), EventLogEntryType.Information)
        sb = Nothing

        ' Update SystemId in the Evsator DB
        Try
            ' Uses a CDb built with empty arguments rather than GetDbObject. Any exception is
            ' logged at debug level only, and startup continues.
            Dim db As CDb = New CDb("", "", "", "", "")
            If db.GetVelocityDBMode() Then
                db.UpdateEvsatorSystemId(g_strEvsatorSystemId)
            End If
            db = Nothing
        Catch ex As Exception
            Log("Error updating Evsator system id:" & ex.Message, enLogLevels.logDEBUG, 0)
        End Try

        ' Success is reported only after init, both listeners and the summary are done; after Run
        ' returns, the service waits for worker threads and then calls DoTerminate.
        objInitInfo = New CInitInfo(True, "")
        SetInitInfo(False, objInitInfo)

        ' Loop...
        Run()

        ' Done!!
        WaitForThreads()
        DoTerminate()
    End Sub


    ''' <summary>
    ''' Builds log text describing the client endpoints in the system.serviceModel/client config
    ''' section. Example: with two endpoints it returns "2 PAM API client endpoints were found…"
    ''' followed by one tab-indented line each for endpoint #1 and #2, giving name and address.
    ''' </summary>
    Private Function GetPamApiEndpointsLogInfo() As String
        Dim sb As StringBuilder = New StringBuilder
        Dim endpoints As ChannelEndpointElementCollection = (CType(ConfigurationManager.GetSection("system.serviceModel/client"), ClientSection)).ElementInformation.Properties(String.Empty).Value

        ' Only the wording changes for a single endpoint; zero endpoints uses the plural form with
        ' 0.
        If endpoints.Count = 1 Then
            sb.AppendLine("1 PAM API client endpoint was found in the app.config file!")
        Else
            sb.AppendLine(endpoints.Count & " PAM API client endpoints were found in the app.config file!")
        End If

        Dim name As String
        Dim address As String
        Dim endpoint As ChannelEndpointElement
        Dim counter As Integer = 0

        For Each endpoint In endpoints
            counter += 1
            name = endpoint.Name
            address = endpoint.Address.ToString()
            sb.AppendLine(vbTab & "endpoint #" & counter & ": name=" & name & ", address=" & address)
        Next


        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds a new CDb over a Windows-authenticated connection string. Example: server S and
    ''' database D give "Server=S;Database=D;Trusted_Connection=yes;Connect
    ''' Timeout=15;Pooling=False". Each worker thread and FRTC request gets its own object from
    ''' here.
    ''' </summary>
    Private Function GetDbObject() As CDb
        Dim strConn As Object
        strConn = "Server=" & m_strSqlServer & ";Database=" & m_strDb & ";Trusted_Connection=yes"
        ' With Pooling=False each CDb opens its own connection. Trusted_Connection uses Windows
        ' authentication and Connect Timeout is in seconds.
        strConn &= ";Connect Timeout=15;Pooling=False"
        Return New CDb(strConn, m_strAppRole, m_strAppRolePassword, m_strDb, m_strSqlServer)
    End Function

    ''' <summary>
    ''' Joins the OCSP URLs, each in single quotes and separated by "; ". Example: a and b give
    ''' "'a'; 'b'". An array that is Nothing gives an empty string.
    ''' </summary>
    Private Function GetEvsatorOcspUrlString() As String
        If g_arrEvsatorOcspUrls Is Nothing = False Then
            Dim strUrl As New StringBuilder()
            For index = 0 To g_arrEvsatorOcspUrls.Length - 1
                If index > 0 Then strUrl.Append("; ")
                strUrl.Append("'" & g_arrEvsatorOcspUrls(index) & "'")
            Next
            Return strUrl.ToString()
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Only raises the shared shutdown flag; it does not stop the listener or worker threads
    ''' itself.
    ''' </summary>
    Public Sub DoServerShutdown()
        g_fShutdown = True
    End Sub

    Private Sub DoTerminate()

        ' Each statement runs even if an earlier one throws, so a mutex or file that is already
        ' Nothing or closed does not stop the remaining cleanup.
        On Error Resume Next        ' Try to clean up everything.
        g_mThreadCount.Close()
        g_mThreadCount = Nothing
        g_mFile.Close()
        g_mFile = Nothing
    End Sub


    ''' <summary>
    ''' Polls the shared thread count every 100 ms with no timeout; it returns at once when the
    ''' count is zero or less.
    ''' </summary>
    Public Sub WaitForThreads()
        Do While g_lngThreadCount > 0
            ' wait for all the threads to finish
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' Replaces the caller's variable with a new unnamed mutex that the creating thread does not
    ''' own, so it is local to this process.
    ''' </summary>
    Public Shared Sub CreateMutex(ByRef mNew As Mutex)
        mNew = New Mutex(False)
    End Sub
End Class
