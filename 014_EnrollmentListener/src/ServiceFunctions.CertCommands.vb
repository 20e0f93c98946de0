' Handles two worker-thread jobs for the enrollment listener: checking a certificate that arrives
' as an XML command over a TCP socket, and replacing the PIV and CARD auth certificates of an
' existing host user with ones taken from received person data. Each worker reads its inputs by
' position from a Collection, surrounds its work with IncrementThreadCount and
' DecrementThreadCount, and collects a trace in a StringBuilder. The trace goes to
' WriteAllThreadInfo on success or to an error writer on failure. Both workers pick the
' certificate checker from the shared g_eCheckCertApi and g_eCheckCertType settings and record the
' outcome as an event through the shared database object. The XML worker answers over the socket,
' while the update worker answers through SendUpdateCertsResponse. CheckEndOfXmlCommandRequest,
' CloseSocket and SendCheckCertCommandError are the socket helpers the XML path relies on.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports EnrollListener
Imports AlveZa
Imports AlveZa.CConfig
Imports CertSdk
Imports CertSdk.CApi
Imports CertSdk.CUIEnrollmentEvent

Partial Friend Class ServiceFunctions

    'determines whether to use both the PIV-I AgencyCode and the CredentialNo when checking for PIV-I creds

    Private Sub ProcessValidateCertForXmlCommand(ByVal objCollection As Object)

        ' Filled ByRef by whichever checker runs; it later picks both the XML result node and the
        ' type of event that gets logged.
        Dim enCertMessageType As CCertFunctions.enCertMessageType
        ' Set by CheckEndOfXmlCommandRequest to the number of characters before the Chr(1) end
        ' marker, which is the length passed to Substring.
        Dim lngEndIndex As Long

        Dim strLogText As New StringBuilder
        strLogText.AppendLine("Processing xml cert command for client socket connecting at: " & Now.ToString)

        ' Every exit below, error or success, ends with a matching DecrementThreadCount, so any
        ' new early return must also call it to keep the count balanced.
        Call IncrementThreadCount()

        'NOTE!  clsDb is a shared object that should NOT be disposed of herein!!!
        Dim colParams As Collection = DirectCast(objCollection, Collection)

        ' The VB Collection is 1-based and read by position: the caller must add the client
        ' socket, its thread and the database object in exactly this order, or the implicit
        ' conversions here fail.
        Dim sckClient As TcpClient = colParams.Item(1)
        Dim thdClient As Thread = colParams.Item(2)
        Dim clsDb As CDb = colParams.Item(3)
        objCollection = Nothing

        Dim strClientIpAddress As String = ""
        Dim lngClientPort As Integer
        Dim strClientInfo As String = ""
        ' RemoteEndPoint is converted implicitly to IPEndPoint; when it is Nothing, strClientInfo
        ' stays empty and the log and error messages carry no address.
        Dim ipepClient As IPEndPoint = sckClient.Client.RemoteEndPoint
        If ipepClient IsNot Nothing Then
            strClientIpAddress = ipepClient.Address.ToString
            lngClientPort = ipepClient.Port
            strClientInfo = "(client IP=" & strClientIpAddress & ", port=" & lngClientPort & ")"
        End If
        strLogText.AppendLine("Client connection info is: " & strClientInfo)

        Dim strXml As String = ""
        Dim strError As String = ""
        Dim NetStrm As NetworkStream = sckClient.GetStream()

        ' Each failure branch follows the same sequence: send an error result to the client, write
        ' the trace with the error, close the stream and then the socket, and decrement the thread
        ' count before leaving.
        If Not NetStrm.CanRead Then
            strError = "Unable to read from socket"
            Call SendCheckCertCommandError(sckClient, strError, strClientInfo)
            Call WriteThreadError(strLogText, strError, strClientInfo)
            NetStrm.Close()
            sckClient.Close()
            strLogText = Nothing
            Call DecrementThreadCount()
            Exit Sub
        End If

        ' VB array bounds are inclusive, so this buffer holds 2049 bytes, which is the most a
        ' single Read can return.
        Dim bytes(2048) As [Byte]
        Dim msgRead As New StringBuilder
        Dim lngBytes As Long = 0

        Dim fNewDataReceived As Boolean
        Dim dteMsgTimeout As Date
        ' Idle limit in seconds, measured from dteMsgTimeout; the clock restarts each time a
        ' partial message grows, so a sender that keeps trickling data keeps the connection open.
        Dim lngMsgTimeout As Long = 30  'msg timeout value is 30 seconds

        dteMsgTimeout = Now

        Do
            ' Length before this pass; comparing against it after the read tells whether this pass
            ' added anything.
            Dim lngCurrMsgLen As Long = msgRead.ToString.Length
            'Check for data on the socket stream
            Try
                ' DataAvailable is polled instead of blocking on Read, so the loop can sleep
                ' between polls and enforce its own timeout.
                fNewDataReceived = NetStrm.DataAvailable
            Catch ex As Exception
                strError = "DataAvailable() exception: " & ex.Message
                Call SendCheckCertCommandError(sckClient, strError, strClientInfo)
                Call WriteThreadError(strLogText, strError, strClientInfo)
                NetStrm.Close()
                sckClient.Close()
                strLogText = Nothing
                Call DecrementThreadCount()
                Exit Sub
            End Try

            If fNewDataReceived Then
                Try
                    ' Read runs only after DataAvailable reported data, so it returns what has
                    ' already arrived rather than waiting.
                    lngBytes = NetStrm.Read(bytes, 0, bytes.Length)
                Catch ex As Exception
                    strError = "Exception reading from stream: " & ex.Message
                    Call SendCheckCertCommandError(sckClient, strError, strClientInfo)
                    Call WriteThreadError(strLogText, strError, strClientInfo)
                    NetStrm.Close()
                    sckClient.Close()
                    strLogText = Nothing
                    Call DecrementThreadCount()
                    Exit Sub
                End Try
                ' Decoding is ASCII, so any byte above 127 becomes '?'; a zero-byte read adds
                ' nothing and counts as an idle pass.
                If lngBytes > 0 Then msgRead.Append(System.Text.Encoding.ASCII.GetString(bytes, 0, lngBytes))
            End If

            If msgRead.ToString.Length > lngCurrMsgLen Then
                'we've read data which appended to current message, check if full message was read...
                If CheckEndOfXmlCommandRequest(msgRead.ToString, lngEndIndex) = True Then
                    ' Only the text before the first Chr(1) is kept, and anything received after
                    ' the marker in the same read is dropped. Example: 'ABC' & Chr(1) & 'xy' gives
                    ' an end index of 3 and strXml 'ABC'.
                    strXml = msgRead.ToString.Substring(0, lngEndIndex)
                    Exit Do
                Else
                    ' A partial message arrived without its marker: restart the idle clock so the
                    ' 30 seconds count from this latest data.
                    dteMsgTimeout = Now
                End If

            Else
                'no new data was appended to msg read in this loop so sleep a little to save processor cycles
                Call Thread.Sleep(100)

                'If no new values are read for the set timeout value, then break out of this loop and close the socket.
                If DateDiff(DateInterval.Second, dteMsgTimeout, Now) > lngMsgTimeout Then
                    ' DateDiff with DateInterval.Second counts whole-second boundaries crossed, so
                    ' with a limit of 30 this fires once 31 boundaries have passed since the last
                    ' data. That is roughly 30 to 31 seconds of silence plus up to one 100 ms
                    ' sleep.
                    strError = "Message timeout, more than " & lngMsgTimeout & " seconds have elapsed since data was received"
                    Call SendCheckCertCommandError(sckClient, strError, strClientInfo)
                    ' The partial text is added only to the logged error, after the shorter
                    ' message has already been sent to the client.
                    strError = strError & "; received message is:" & vbCrLf & vbTab & msgRead.ToString
                    Call WriteThreadError(strLogText, strError, strClientInfo)
                    NetStrm.Close()
                    sckClient.Close()
                    strLogText = Nothing
                    Call DecrementThreadCount()
                    Exit Sub
                End If
            End If
        Loop

        Dim xmlDocIn As XmlDocument = Nothing
        ' LoadXmlDoc reports failure by returning False; the raw text is echoed into the error so
        ' the bad payload appears in both the log and the client reply.
        If Not MyXmlFunctions.LoadXmlDoc(strXml, xmlDocIn, False) Then
            strError = "Unexpected error: received data is not valid xml; received data is '" & strXml & "'"
            Call SendCheckCertCommandError(sckClient, strError, strClientInfo)
            Call WriteThreadError(strLogText, strError, strClientInfo)
            NetStrm.Close()
            sckClient.Close()
            strLogText = Nothing
            Call DecrementThreadCount()
            Exit Sub
        End If

        Dim bytCert As Byte() = Nothing
        ' GetCheckCertCommandCert extracts the certificate bytes from the parsed command; its
        ' error text is prefixed before being sent and logged.
        If Not GetCheckCertCommandCert(xmlDocIn, bytCert, strError) Then
            strError = "GetCheckCertCommandCert failed: " & strError
            Call SendCheckCertCommandError(sckClient, strError, strClientInfo)
            Call WriteThreadError(strLogText, strError, strClientInfo)
            NetStrm.Close()
            sckClient.Close()
            strLogText = Nothing
            Call DecrementThreadCount()
            Exit Sub
        End If

        ' Certificate checking starts only after the full message, the XML parse and the
        ' certificate extraction have all succeeded.
        strLogText.AppendLine("About to check AuthCert certificate...")
        Dim strCertName As String = ""
        Dim strCertMessage As String = ""
        Dim strCheckCertError As String = ""
        ' The checker comes from shared settings: the first API is called through CCertFunctions,
        ' while the CEvsaTor API branches again on g_eCheckCertType into OCSP or SCVP. An unknown
        ' value in either setting becomes an error string instead of an exception, so it goes
        ' through the same error handling.
        If g_eCheckCertApi = enCheckCertApi.cmCorestreet Then
            If Not CCertFunctions.CheckCertWithCorestreet(MyGlobals.GetCertValidatorFile, bytCert, strCertName, strCertMessage, enCertMessageType, strError) Then
                strCheckCertError = "CheckCertWithCorestreet failed with error: " & strError
            End If

        ElseIf g_eCheckCertApi = enCheckCertApi.cmEvsator Then
            Select Case g_eCheckCertType
                Case enCheckCertType.ctOcsp
                    ' The OCSP call receives the license and the array of OCSP URLs; the trailing
                    ' arguments are fixed values on this path.
                    If Not CEvsaTor.CheckCertWithOCSP(MyGlobals.GetCertValidatorFile, bytCert, g_strEvsatorLicense, g_arrEvsatorOcspUrls, strCertName, strCertMessage, enCertMessageType, strError, "", 0, "", "") Then
                        strCheckCertError = "CheckCertWithOCSP failed with error: " & strError
                    End If
                Case enCheckCertType.ctScvp
                    If Not CEvsaTor.CheckCertWithSCVP(GetCertValidatorFile(), bytCert, g_strEvsatorLicense, g_strEvsatorScvpUrl, strCertName, strCertMessage, enCertMessageType, strError, "") Then
                        strCheckCertError = "CheckCertWithSCVP failed with error: " & strError
                    End If
                Case Else
                    strCheckCertError = "Unexpected error: unrecognized CheckCertType value '" & g_eCheckCertType.ToString & "'"
            End Select

        Else
            strCheckCertError = "Unexpected error: unrecognized CheckCertApi value '" & g_eCheckCertApi.ToString & "'"
        End If


        ' A non-empty strCheckCertError means the checker itself could not run or finish. A
        ' certificate that was checked and found invalid does not take this branch; it is reported
        ' back through the normal result node below.
        If strCheckCertError <> "" Then
            strError = "ERROR checking AuthCert certificate: " & strCheckCertError
            ' strMsg keeps the text sent to the client, while strError may gain a note about a
            ' logging failure that goes only to the local log.
            Dim strMsg As String = strError
            Dim strLogError As String = ""
            If Not LogXmlCommandCheckCertErrorToVelocity(clsDb, New CCertCheckByXmlEvent.CCertCheckErrorEvent("EnrollmentListener", strCheckCertError), strLogError) Then
                strError = strError & vbCrLf & "LogCheckCertErrorToVelocity failed: " & strLogError
            End If

            Call SendCheckCertCommandError(sckClient, strMsg, strClientInfo)
            Call WriteThreadError(strLogText, strError, strClientInfo)
            NetStrm.Close()
            sckClient.Close()
            strLogText = Nothing
            Call DecrementThreadCount()
            Exit Sub
        Else
            ' The name, message and message type are written to the trace whatever the check
            ' concluded.
            Dim strCertCheckResult As String = "CertCheck API returned CertName='" & strCertName & "'; CertMessage='" & strCertMessage & "'"
            strLogText.AppendLine(strCertCheckResult & "; CertMsgType='" & CCertFunctions.GetCertMessageTypeString(enCertMessageType) & "'")
            ' The reply is built from the check result alone, before any logging, so a database
            ' logging failure cannot change what the client receives.
            Dim xnCryptoResult As XmlNode = GetCheckCertCommandResult(enCertMessageType, strCertMessage)

            Dim objCertCheckEvent As CCertCheckByXmlEvent = Nothing
            ' Only the three listed message types create an event; any other type leaves
            ' objCertCheckEvent Nothing, so nothing is logged but the result is still sent.
            Select Case enCertMessageType
                Case CCertFunctions.enCertMessageType.mtCertError
                    objCertCheckEvent = New CCertCheckByXmlEvent.CCertCheckErrorEvent("EnrollmentListener", "CheckCert returned error: " & strCertMessage)
                Case CCertFunctions.enCertMessageType.mtInvalidCert
                    objCertCheckEvent = New CCertCheckByXmlEvent.CInvalidCertEvent("EnrollmentListener", strCertName)
                Case CCertFunctions.enCertMessageType.mtValidCert
                    objCertCheckEvent = New CCertCheckByXmlEvent.CValidCertEvent("EnrollmentListener", strCertName)
            End Select

            If objCertCheckEvent IsNot Nothing Then
                Dim strLogError As String = ""
                ' A logging failure is recorded in the trace but does not stop the reply.
                If Not LogXmlCommandCertCheckEventToVelocity(clsDb, objCertCheckEvent, strLogError) Then
                    strLogText.AppendLine("ERROR!  LogXmlCommandCertCheckEventToVelocity failed with error: " & strLogError)
                End If
            End If

            ' The result is sent before the socket closes; CloseSocket then ignores close errors,
            ' unlike the error branches, which call Close directly.
            Call SendCheckCertCommandResult(sckClient, xnCryptoResult, strClientInfo)

            'We're all done now...
            Call CloseSocket(NetStrm, sckClient)
            NetStrm = Nothing
            sckClient = Nothing
        End If

        ' Only the success path reaches here; every error branch has already written its trace
        ' through WriteThreadError and returned.
        Call WriteAllThreadInfo(strLogText)
        strLogText = Nothing

        Call DecrementThreadCount()

    End Sub

    ''' <summary>
    ''' Runs on its own thread for one update-certs request identified by a client id. It validates
    ''' the received person data, decodes the Base64 PIV and CARD auth certificates, and finds the
    ''' host user by FASCN UDF values for PIV or by a UUID UDF value for PIV-I. It can optionally
    ''' validate each certificate before calling UpdateExistingUserCerts. Every outcome is answered
    ''' with SendUpdateCertsResponse, and every failure goes through
    ''' WriteUpdateCertsAndVelocityEventError before the thread count is decremented.
    ''' </summary>
    Private Sub ProcessUpdateCerts(ByVal objCollection As Object)

        Dim strLogText As New StringBuilder
        strLogText.AppendLine("Processing UpdateCerts for event received at: " & Now.ToString)

        Call IncrementThreadCount()

        Dim colParams As Collection = DirectCast(objCollection, Collection)

        ' Items are read by position from a 1-based Collection; the caller must add client id,
        ' person info, FASCN UDF array, UUID UDF, database object and listener thread in this
        ' order.
        Dim lngClientId As Integer = colParams.Item(1)
        Dim objPersonInfo As IPersonInfo = colParams.Item(2)
        Dim udfFascnArray As CFascnUDF() = colParams.Item(3)
        Dim udfUuidData As CUuidUDF = colParams.Item(4)
        Dim clsDb As CDb = colParams.Item(5)
        Dim thrListener As Thread = colParams.Item(6)
        objCollection = Nothing

        Dim strClientInfo As String = "(Client Id = '" & lngClientId & "')"
        strLogText.AppendLine("Client connection info is: " & strClientInfo)

        ' These become True only when the matching certificate passes the check below; with checks
        ' turned off they stay False all the way to UpdateExistingUserCerts.
        Dim fPivCertLoaded As Boolean = False
        Dim fCardCertLoaded As Boolean = False

        Dim bytPivCertData As Byte() = Nothing
        Dim bytCardCertData As Byte() = Nothing

        ' Passed to UpdateExistingUserCerts and used in every reply from the check stage on;
        ' replies sent before that stage report the still-False loaded flags instead.
        Dim fAttemptedToUpdatePivCerts As Boolean = False
        Dim fAttemptedToUpdateCardCerts As Boolean = False

        Dim strError As String = ""
        'first, make sure custom message data was received and if so, load fields
        If objPersonInfo Is Nothing Then
            ' Checked before any member access, since every later step reads properties of
            ' objPersonInfo.
            strError = "PersonInfo data is NULL"
            Dim strSendError As String = ""
            ' Error pattern used throughout: reply with True and the message prefixed with 'ERROR,
            ' ', note whether the reply itself went out, then write the trace and log the error,
            ' decrement the thread count and return.
            If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fPivCertLoaded, fCardCertLoaded, True, "ERROR, " & strError, strSendError) Then
                strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
            Else
                strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
            End If

            Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
            strLogText = Nothing
            Call DecrementThreadCount()
            Exit Sub
        End If

        ' VB And evaluates both sides, which is harmless here because objPersonInfo is known to be
        ' non-null. Only one of the two certificates needs to be present to continue.
        If objPersonInfo.PIVAuthCertificate = "" And
                    objPersonInfo.CardAuthCertificate = "" Then
            strError = "PIVAuthCertificate and CardAuthCertificate values are both blank"
            Dim strSendError As String = ""
            If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fPivCertLoaded, fCardCertLoaded, True, "ERROR, " & strError, strSendError) Then
                strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
            Else
                strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
            End If

            Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
            strLogText = Nothing
            Call DecrementThreadCount()
            Exit Sub
        End If

        If objPersonInfo.PIVAuthCertificate <> "" Then
            Try
                ' A malformed Base64 string ends the whole request, even when the other
                ' certificate is well formed.
                bytPivCertData = Convert.FromBase64String(objPersonInfo.PIVAuthCertificate)
            Catch ex As Exception
                strError = "Exception converting PIVAuthCertificate Base64Certificate string: FromBase64String exception: " & ex.Message
                Dim strSendError As String = ""
                If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fPivCertLoaded, fCardCertLoaded, True, "ERROR, " & strError, strSendError) Then
                    strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
                Else
                    strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
                End If

                Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
                strLogText = Nothing
                Call DecrementThreadCount()
                Exit Sub
            End Try
        End If

        If objPersonInfo.CardAuthCertificate <> "" Then
            Try
                bytCardCertData = Convert.FromBase64String(objPersonInfo.CardAuthCertificate)
            Catch ex As Exception
                strError = "Exception converting CardAuthCertificate Base64Certificate string: FromBase64String exception: " & ex.Message
                Dim strSendError As String = ""
                If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fPivCertLoaded, fCardCertLoaded, True, "ERROR, " & strError, strSendError) Then
                    strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
                Else
                    strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
                End If

                Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
                strLogText = Nothing
                Call DecrementThreadCount()
                Exit Sub
            End Try
        End If

        ' Covers the case where neither decode produced an array, so at least one certificate is
        ' available from here on.
        If bytPivCertData Is Nothing And bytCardCertData Is Nothing Then
            strError = "NULL data returned after converting Base64Certificate strings"
            Dim strSendError As String = ""
            If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fPivCertLoaded, fCardCertLoaded, True, "ERROR, " & strError, strSendError) Then
                strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
            Else
                strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
            End If

            Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
            strLogText = Nothing
            Call DecrementThreadCount()
            Exit Sub
        End If

        ' Only the log line depends on which arrays are present; a Nothing array is later skipped
        ' by the check loop.
        If bytPivCertData Is Nothing Then
            strLogText.AppendLine("PivCert data is NULL, CardCert data was loaded from PersonInfo data!")

        ElseIf bytCardCertData Is Nothing Then
            strLogText.AppendLine("CardCert data is NULL, PivCert data was loaded from PersonInfo data!")

        Else
            strLogText.AppendLine("PivCert data and CardCert data were both loaded from PersonInfo data!")
        End If

        Dim strFirstName As String = objPersonInfo.FirstName
        Dim strLastName As String = objPersonInfo.LastName

        strLogText.AppendLine("PersonInfo data received with first name '" & strFirstName & "', last name '" & strLastName & "'")

        ' When MyGlobals.g_fDoEnrollmentCertChecks is False, the validation stage is skipped and
        ' the certificates reach UpdateExistingUserCerts unchecked.
        Dim fCheckCert As Boolean
        If Not MyGlobals.g_fDoEnrollmentCertChecks Then
            strLogText.AppendLine("Checking certs during enrollment is turned OFF; this user's AuthCert data will NOT be authenticated")
            fCheckCert = False
        Else
            strLogText.AppendLine("Checking certs during enrollment is turned ON; this user's AuthCert data will be authenticated!")
            fCheckCert = True
        End If

        ' PIV-I detection uses the shared m_fCheckPivIAgencyCodeOnly switch along with agency,
        ' system code and credential number, and its result decides every later choice between
        ' FASCN and UUID handling.
        Dim fIsPivICard As Boolean = AlveZa.CConfig.IsPivIUser(m_fCheckPivIAgencyCodeOnly, objPersonInfo.Agency.Value, objPersonInfo.SystemCode.Value, objPersonInfo.CredentialNo.Value)

        If fIsPivICard Then
            strLogText.AppendLine("objPerson.Agency value is '" & objPersonInfo.Agency.Value & "', objPerson.SystemCode value is '" & objPersonInfo.SystemCode.Value &
                "', and objPerson.CredentialNo value is '" & objPersonInfo.CredentialNo.Value & "'; this is a PIV-I card user!")
        Else
            strLogText.AppendLine("this person data is for a PIV card user!")
        End If

        ' strFascnUdfValueList is filled by LoadPersonFascnData and reused in the user-not-found
        ' message; arrFascnUdfValues is passed to whichever loader runs.
        Dim strFascnUdfValueList As String = ""
        Dim strProcessMode As String = ""
        Dim arrFascnUdfValues As CApi.CUdfValue() = Nothing

        'UPDATED 10/19/2021 to load PIV-I PersonInfo data into UDFs for use in updating certs 
        If Not fIsPivICard Then
            ' Copies the person's FASCN fields into the configured UDF entries; the emptiness
            ' check and the user lookup below read udfFascnArray, so this step must run first.
            If Not LoadPersonFascnData(objPersonInfo, udfFascnArray, arrFascnUdfValues, strFascnUdfValueList, strProcessMode, strError) Then
                strError = "LoadPersonFascnData failed: " & strError
                Dim strSendError As String = ""
                If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fPivCertLoaded, fCardCertLoaded, True, "ERROR, " & strError, strSendError) Then
                    strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
                Else
                    strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
                End If

                Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
                strLogText = Nothing
                Call DecrementThreadCount()
                Exit Sub
            End If
        Else
            'PIV-I user
            If Not LoadPersonUuidData(objPersonInfo, udfUuidData, arrFascnUdfValues, strProcessMode, strError) Then
                ' Reached when LoadPersonUuidData, which fills udfUuidData for PIV-I users,
                ' reports failure.
                strError = "LoadPersonUuidData failed: " & strError
                Dim strSendError As String = ""
                If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fPivCertLoaded, fCardCertLoaded, True, "ERROR, " & strError, strSendError) Then
                    strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
                Else
                    strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
                End If

                Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
                strLogText = Nothing
                Call DecrementThreadCount()
                Exit Sub
            End If
        End If

        If Not fIsPivICard Then
            'for regular PIV cards, make sure enrollment fascn user values are loaded
            For Each udfFascnKey As CFascnUDF In udfFascnArray
                ' The first UDF left empty ends the request; the message lists every configured
                ' FASCN field number so the configuration can be compared with the received data.
                If udfFascnKey.m_strValue = "" Then
                    strError = "Unable to update certs for current Velocity user's FASCN values; UDF value not loaded for UDF type '" & udfFascnKey.FieldName & "'; " &
                        "User Enrollment is currently configured to use the following FASCN udf values: " & GetFascnUdfsFieldNumbers(udfFascnArray)
                    Dim strSendError As String = ""
                    If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fPivCertLoaded, fCardCertLoaded, True, "ERROR, " & strError, strSendError) Then
                        strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
                    Else
                        strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
                    End If

                    Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
                    strLogText = Nothing
                    Call DecrementThreadCount()
                    Exit Sub
                End If
            Next

        Else
            'for PIV-I cards, make sure enrollment uuid field value is loaded
            If udfUuidData.m_strValue = "" Then
                ' PIV-I users rely on a single UUID UDF, so one empty value is enough to stop.
                strError = "Unable to update certs for current Velocity user's UUID value; UDF value not loaded for UUID; " &
                    "User Enrollment is currently configured to use the following udf value: " & GetUuidUdfFieldNumber(udfUuidData)
                Dim strSendError As String = ""
                If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fPivCertLoaded, fCardCertLoaded, True, "ERROR, " & strError, strSendError) Then
                    strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
                Else
                    strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
                End If

                Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
                strLogText = Nothing
                Call DecrementThreadCount()
                Exit Sub
            End If
        End If

        Dim lngHostId As Integer
        Dim fIsHostUser As Boolean

        Dim strHostFirstName As String = ""

        If Not fIsPivICard Then

            ' A False return means the lookup call itself failed; a lookup that ran but found no
            ' user is reported separately through fIsHostUser.
            If Not clsDb.CheckUserWithUDFValues(udfFascnArray, fIsHostUser, lngHostId, strHostFirstName, strError) Then
                strError = "CheckUserWithUDFValues failed with error: " & strError
                Dim strSendError As String = ""
                If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fPivCertLoaded, fCardCertLoaded, True, "ERROR, " & strError, strSendError) Then
                    strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
                Else
                    strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
                End If

                Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
                strLogText = Nothing
                Call DecrementThreadCount()
                Exit Sub
            End If

            If Not fIsHostUser Then
                strError = "Unable to update certs!  User not found in Velocity with the following FASCN UDF values: " & strFascnUdfValueList
                Dim strSendError As String = ""
                If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fPivCertLoaded, fCardCertLoaded, True, "ERROR, " & strError, strSendError) Then
                    strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
                Else
                    strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
                End If

                Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
                strLogText = Nothing
                Call DecrementThreadCount()
                Exit Sub
            End If

            ' lngHostId now holds the user id later passed to UpdateExistingUserCerts and to the
            ' success event.
            strLogText.AppendLine("Velocity user with id '" & lngHostId & "' and name '" & strHostFirstName & "' has matching FASCN UDF values for the current PIV card")

        Else
            'PIV-I user

            If Not clsDb.CheckUserWithUuidUDFValue(udfUuidData, fIsHostUser, lngHostId, strHostFirstName, strError) Then
                ' Same two-stage result as the FASCN lookup: this branch means the call failed,
                ' not that no user matched.
                strError = "CheckUserWithUuidUDFValue failed with error: " & strError
                Dim strSendError As String = ""
                If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fPivCertLoaded, fCardCertLoaded, True, "ERROR, " & strError, strSendError) Then
                    strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
                Else
                    strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
                End If

                Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
                strLogText = Nothing
                Call DecrementThreadCount()
                Exit Sub
            End If

            If Not fIsHostUser Then
                ' The UUID value itself is included, since it is the only key used for PIV-I
                ' matching.
                strError = "Unable to update certs!  User not found in Velocity with the following UUID UIDF value: " & udfUuidData.m_strValue
                Dim strSendError As String = ""
                If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fPivCertLoaded, fCardCertLoaded, True, "ERROR, " & strError, strSendError) Then
                    strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
                Else
                    strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
                End If

                Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
                strLogText = Nothing
                Call DecrementThreadCount()
                Exit Sub
            End If


            strLogText.AppendLine("Velocity user with id '" & lngHostId & "' and name '" & strHostFirstName & "' has matching UUID UDF values for the current PIV-I card")
        End If


        ' The validation stage runs only when enrollment checks are on, and any failure here ends
        ' the request before UpdateExistingUserCerts runs.
        If fCheckCert Then
            Dim fFoundPivCert As Boolean = False
            Dim fFoundCardCert As Boolean = False

            'loop thru once to check PivAuthCert and Once to check CardAuthCert, if present
            For intTempCertType As Integer = 1 To 2
                ' True only on the first pass, so it separates the PIV certificate from the CARD
                ' one when the loaded flags are set.
                Dim fCheckingAuthCert As Boolean = False
                Dim strCertType As String = ""
                Dim bytCertData As Byte() = Nothing
                If intTempCertType = 1 Then
                    '1st time thru loop, check PivAuthCert in PersonInfo data
                    strLogText.AppendLine("About to check PIV AuthCert certificate...")
                    fCheckingAuthCert = True
                    strCertType = "PIV"
                    bytCertData = bytPivCertData

                Else
                    '2nd time thru loop, check CardAuthCert in PersonInfo data
                    strLogText.AppendLine("About to check CARD AuthCert certificate...")
                    strCertType = "CARD"
                    bytCertData = bytCardCertData

                End If

                ' A missing certificate is skipped rather than failed. For example, a request
                ' carrying only a CARD certificate logs 'PIV cert data is NULL' on pass 1 and
                ' checks CARD on pass 2.
                If bytCertData Is Nothing Then
                    strLogText.AppendLine(strCertType & " cert data is NULL")

                Else
                    Dim strCertName As String = ""
                    Dim strCertMessage As String = ""
                    Dim enCertMessageType As CCertFunctions.enCertMessageType

                    Dim strCheckCertError As String = ""
                    ' This dispatch mirrors the one in ProcessValidateCertForXmlCommand, except
                    ' that the Evsator calls here pass g_intEvsatorTimeout.
                    If g_eCheckCertApi = enCheckCertApi.cmCorestreet Then
                        If Not CCertFunctions.CheckCertWithCorestreet(MyGlobals.GetCertValidatorFile, bytCertData, strCertName, strCertMessage, enCertMessageType, strError) Then
                            strCheckCertError = "CheckCertWithCorestreet failed with error: " & strError
                        End If

                    ElseIf g_eCheckCertApi = enCheckCertApi.cmEvsator Then
                        Select Case g_eCheckCertType
                            Case enCheckCertType.ctOcsp
                                If Not CEvsaTor.CheckCertWithOCSP(MyGlobals.GetCertValidatorFile, bytCertData, g_strEvsatorLicense, g_arrEvsatorOcspUrls, strCertName, strCertMessage, enCertMessageType, strError, g_intEvsatorTimeout, 0, "", "") Then
                                    strCheckCertError = "CheckCertWithOCSP failed with error: " & strError
                                End If
                            Case enCheckCertType.ctScvp
                                If Not CEvsaTor.CheckCertWithSCVP(GetCertValidatorFile(), bytCertData, g_strEvsatorLicense, g_strEvsatorScvpUrl, strCertName, strCertMessage, enCertMessageType, strError, g_intEvsatorTimeout) Then
                                    strCheckCertError = "CheckCertWithSCVP failed with error: " & strError
                                End If
                            Case Else
                                strCheckCertError = "Unexpected error: unrecognized CheckCertType value '" & g_eCheckCertType.ToString & "'"
                        End Select

                    Else
                        strCheckCertError = "Unexpected error: unrecognized CheckCertApi value '" & g_eCheckCertApi.ToString & "'"
                    End If

                    ' As in the XML path, a non-empty error means the checker did not finish; the
                    ' request fails even if the other certificate already passed.
                    If strCheckCertError <> "" Then
                        strError = "CheckCert failed for " & strCertType & " cert" &
                                " with error: " & strCheckCertError

                        'Log the CheckCert error to the Velocity database...
                        Dim strLogError As String = ""
                        ' Uses the CCertCheckEvent classes rather than the XML command's
                        ' CCertCheckByXmlEvent classes, so the two paths log different event
                        ' types.
                        If Not LogCheckCertErrorToVelocity(clsDb, New CCertCheckEvent.CCertCheckErrorEvent("EnrollmentListener", strCheckCertError), strLogError) Then
                            strError = strError & vbCrLf & "LogCheckCertErrorToVelocity failed: " & strLogError
                        End If

                        Dim strSendError As String = ""
                        If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fAttemptedToUpdatePivCerts, fAttemptedToUpdateCardCerts, True, "ERROR, " & strError, strSendError) Then
                            strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
                        Else
                            strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
                        End If

                        Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
                        strLogText = Nothing
                        Call DecrementThreadCount()
                        Exit Sub

                    Else
                        'check again for valid cert-result?
                        If enCertMessageType <> CCertFunctions.enCertMessageType.mtValidCert Then
                            ' Anything other than mtValidCert is a refusal here, whereas the XML
                            ' path reports an invalid certificate back to the client as a normal
                            ' result.
                            strError = "CheckCert for " & strCertType & " cert did not return a valid cert status; " &
                                "CertName='" & strCertName & "'; CertMessageType='" & CCertFunctions.GetCertMessageTypeString(enCertMessageType) &
                                "'; CertMessage='" & strCertMessage & "'"

                            Dim objCertCheckEvent As CCertCheckEvent = Nothing
                            ' Case Else covers any further message type, so an event object always
                            ' exists before logging on this branch.
                            Select Case enCertMessageType
                                Case CCertFunctions.enCertMessageType.mtCertError
                                    objCertCheckEvent = New CCertCheckEvent.CCertCheckErrorEvent("EnrollmentListener", "CheckCert for " & strCertType & " cert returned error: " & strCertMessage)
                                Case CCertFunctions.enCertMessageType.mtInvalidCert
                                    objCertCheckEvent = New CCertCheckEvent.CInvalidCertEvent("EnrollmentListener", strCertType, strCertName)
                                Case Else
                                    objCertCheckEvent = New CCertCheckEvent.CCertCheckErrorEvent("EnrollmentListener", "valid cert status not returned for " & strCertType & " cert")
                            End Select

                            Dim strLogError As String = ""
                            If Not LogCertCheckEventToVelocity(clsDb, objCertCheckEvent, strLogError) Then
                                strError = strError & vbCrLf & "LogCertCheckEventToVelocity failed: " & strLogError
                            End If

                            Dim strSendError As String = ""
                            If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fAttemptedToUpdatePivCerts, fAttemptedToUpdateCardCerts, True, "ERROR, " & strError, strSendError) Then
                                strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
                            Else
                                strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
                            End If

                            Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
                            strLogText = Nothing
                            Call DecrementThreadCount()
                            Exit Sub
                        End If

                        ' Reached only for a valid certificate. For example, a valid PIV cert
                        ' alone leaves fPivCertLoaded True and fCardCertLoaded False.
                        If fCheckingAuthCert Then
                            fFoundPivCert = True
                            fPivCertLoaded = True
                        Else
                            fFoundCardCert = True
                            fCardCertLoaded = True
                        End If

                        strLogText.AppendLine("Valid " & strCertType & " cert found with CertName='" & strCertName & "'!")
                        Dim strValidLogError As String = ""
                        ' Logging a valid certificate is best effort; a failure only adds a line
                        ' to the trace.
                        If Not LogValidCertFoundToVelocity(clsDb, New CCertCheckEvent.CValidCertEvent("EnrollmentListener", strCertType, strCertName), strValidLogError) Then
                            strLogText.AppendLine("ERROR! LogValidCertFoundToVelocity failed with error: " & strValidLogError)
                        End If
                    End If
                End If
            Next

            ' Both flags stay False only when both passes skipped their certificate, since every
            ' other outcome either sets a flag or has already returned.
            If Not fFoundPivCert And Not fFoundCardCert Then
                'this shouldn't happen...
                strError = "UNEXPECTED ERROR, PivCert and CardCert could not be checked"

                Dim strLogError As String = ""
                If Not LogCheckCertErrorToVelocity(clsDb, New CCertCheckEvent.CCertCheckErrorEvent("EnrollmentListener", strError), strLogError) Then
                    strError = strError & vbCrLf & "LogCheckCertErrorToVelocity failed: " & strLogError
                End If

                Dim strSendError As String = ""
                If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fAttemptedToUpdatePivCerts, fAttemptedToUpdateCardCerts, True, "ERROR, " & strError, strSendError) Then
                    strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
                Else
                    strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
                End If

                Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
                strLogText = Nothing
                Call DecrementThreadCount()
                Exit Sub
            End If
        End If


        ' Receives both byte arrays, the loaded flags and the trace builder; whatever it leaves in
        ' the attempted flags and strError is reported in the reply on either outcome.
        If Not UpdateExistingUserCerts(clsDb, lngHostId, bytPivCertData, bytCardCertData, fPivCertLoaded, fCardCertLoaded, strLogText, strError, fAttemptedToUpdatePivCerts, fAttemptedToUpdateCardCerts) Then
            strError = "UpdateExistingUserCerts failed with error: " & strError

            Dim strSendError As String = ""
            If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fAttemptedToUpdatePivCerts, fAttemptedToUpdateCardCerts, True, "ERROR, " & strError, strSendError) Then
                strError = strError & vbCrLf & "SendUpdateCertsResponse failed with error: " & strSendError
            Else
                strError = strError & vbCrLf & "SendUpdateCertsResponse completed successfully"
            End If

            Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
            strLogText = Nothing
            Call DecrementThreadCount()
            Exit Sub
        End If

        Dim strMessage As String = "Certs were updated successfully for Velocity user with host user id '" & lngHostId & "'"

        strLogText.AppendLine(strMessage)
        Dim strEventError As String = ""
        ' The success event is logged before the reply. A logging failure is kept in strEventError
        ' and reported, but the update is still treated as successful.
        Dim objEvent As New CUpdateCertsSucceededEvent("EnrollmentListener", lngClientId, lngHostId)
        If Not LogEnrollmentEventToVelocity(clsDb, objEvent, strEventError) Then
            strEventError = "LogEnrollmentEventToVelocity failed for client " & strClientInfo & "; " & strEventError
        End If
        Dim fSentSuccessful As Boolean = False
        Dim strSendSuccessError As String = ""
        ' Passes False in the position where every error reply passes True.
        If Not SendUpdateCertsResponse(lngClientId, objPersonInfo, fAttemptedToUpdatePivCerts, fAttemptedToUpdateCardCerts, fSentSuccessful, "ERROR, " & strError, strSendSuccessError) Then
            strError = "SendUpdateCertsResponse failed with error: " & strSendSuccessError
            ' When both the event logging and the reply failed, the logging error comes first in
            ' the written message.
            If strEventError <> "" Then strError = strEventError & vbCrLf & strError
            Call WriteUpdateCertsAndVelocityEventError(strLogText, strError, lngClientId, strClientInfo, clsDb)
            strLogText = Nothing
            Call DecrementThreadCount()
            Exit Sub
        End If

        ' A non-fatal event-logging error is added to the trace before it is written.
        If strEventError <> "" Then strLogText.AppendLine("Error, " & strEventError)
        strLogText.AppendLine("SendUpdateCertsResponse completed successfully")

        Call WriteAllThreadInfo(strLogText)
        strLogText = Nothing

        Call DecrementThreadCount()

    End Sub

    ''' <summary>
    ''' Looks for the Chr(1) end marker. InStr is 1-based and returns 0 when the marker is absent,
    ''' so subtracting 1 turns a hit into the number of characters before the marker. Example:
    ''' '&lt;x/&gt;' &amp; Chr(1) gives InStr 5, an end index of 4, and the caller keeps
    ''' '&lt;x/&gt;'. A marker in first position gives 0 and an empty command.
    ''' </summary>
    Private Function CheckEndOfXmlCommandRequest(ByVal strMsg As String, ByRef lngEndIndex As Long) As Boolean

        'find last index of data; determine if end of xml command data has been reached
        'the presence of the character 0x01 (Chr(1)) denotes the end of the message data
        lngEndIndex = InStr(strMsg, Chr(1))
        If lngEndIndex > 0 Then
            lngEndIndex = lngEndIndex - 1
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' On Error Resume Next lets the socket close run even if closing the stream throws, and turns
    ''' a Nothing argument into a silent no-op; callers get no sign of any failure.
    ''' </summary>
    Public Sub CloseSocket(ByVal ns As NetworkStream, ByVal sck As TcpClient)

        'close the stream
        On Error Resume Next

        ns.Close()
        sck.Close()

    End Sub


    ''' <summary>
    ''' Wraps the error text as an mtCertError result, so the client receives failures in the same
    ''' XML form and through the same send routine as normal check results.
    ''' </summary>
    Public Sub SendCheckCertCommandError(ByVal sckClient As TcpClient, ByVal strError As String, ByVal strClientInfo As String)

        Dim xnCryptoResult As XmlNode = GetCheckCertCommandResult(CCertFunctions.enCertMessageType.mtCertError, strError)
        Call SendCheckCertCommandResult(sckClient, xnCryptoResult, strClientInfo)

    End Sub

End Class
