' Runs the network side of the enrollment service: it opens an EnrollmentListener on the
' configured address and port, runs a TCP accept loop on a separate certificate-check port, and
' validates PIV and card authentication certificates on worker threads before answering through
' the listener. Worker threads receive their arguments packed in a 1-based Collection, usually
' including the thread object itself and a per-thread CDb. Shared state is the g_fShutdown flag,
' polled by Run and the accept loop, plus a thread counter and two init-result slots, each guarded
' by its own mutex. StartListener must succeed before responses can be sent, because both
' Send*Response methods call m_objListener and turn any exception into a False result.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel
Imports TWCard.CommPro
Imports CommProCtl
Imports VelNetApiCtl
Imports TcpCtl
Imports System.Math
Imports Pam
Imports CertSdk
Imports EnrollListener
Imports CredentialRecords
Imports PivCredentialRecords
Imports CardCredentialRecords
Imports PersonnelRecord


Partial Friend Class ServiceFunctions

	''' <summary>
	''' Reads the named setting under ndParent through GetConfigValue and parses it with
	''' MyFunctions.GetInt; the Boolean result reports whether parsing succeeded, so callers should
	''' test it before trusting intValue.
	''' </summary>
	Private Function GetIntConfigValue(ByVal ndParent As Xml.XmlNode, ByVal strVar As String, ByRef intValue As Integer) As Boolean
		If MyFunctions.GetInt(GetConfigValue(ndParent, strVar, Nothing), intValue) Then
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Same pattern as GetIntConfigValue, parsing the setting with MyFunctions.GetBool.
	''' </summary>
	Private Function GetBoolConfigValue(ByVal ndParent As Xml.XmlNode, ByVal strVar As String, ByRef fValue As Boolean) As Boolean
		If MyFunctions.GetBool(GetConfigValue(ndParent, strVar, Nothing), fValue) Then
			Return True
		Else
			Return False
		End If
	End Function

	Private Function IsHttpUrl(ByVal strUrl As String) As Boolean
		If InStr(strUrl, "http://", CompareMethod.Text) = 1 Then
			IsHttpUrl = True
		ElseIf InStr(strUrl, "https://", CompareMethod.Text) = 1 Then
			IsHttpUrl = True
		Else
			IsHttpUrl = False
		End If
	End Function

	''' <summary>
	''' g_lngThreadCount counts running worker threads; ProcessValidateCerts increments it on entry
	''' and decrements it on every exit path, so each call here must be matched by one
	''' DecrementThreadCount.
	''' </summary>
	Public Sub IncrementThreadCount()
		g_mThreadCount.WaitOne()
		g_lngThreadCount = g_lngThreadCount + 1
		g_mThreadCount.ReleaseMutex()
	End Sub

	Public Sub DecrementThreadCount()
		g_mThreadCount.WaitOne()
		g_lngThreadCount = g_lngThreadCount - 1
		g_mThreadCount.ReleaseMutex()
	End Sub

	''' <summary>
	''' Creates the listener on g_strIP and g_intPort, then opens it; on failure it returns False
	''' with strError naming the failed step and leaves m_objListener as Nothing, so later sends
	''' fail inside their Try blocks instead of using a half-opened listener.
	''' </summary>
	Private Function StartListener(ByRef strError As String) As Boolean
		strError = ""
		Try
			m_objListener = New EnrollListener.EnrollmentListener(g_strIP, g_intPort)
		Catch ex As System.Exception
			strError = "EnrollmentListener exception creating instance: " & ex.Message
			m_objListener = Nothing
			Return False
		End Try
		Try
			m_objListener.Open()
		Catch ex As System.Exception
			strError = "Open exception: " & ex.Message
			' StopListener closes the partly opened listener, and also stops the cert-check socket
			' if that one has already been created, before the reference is dropped.
			StopListener()
			m_objListener = Nothing
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Blocks the calling thread in the cert-check accept loop until shutdown. The startup outcome
	''' is published with SetInitInfo(True, ...) so another thread can read it through GetInitInfo;
	''' a port of zero or less disables the feature but still reports success.
	''' </summary>
	Private Sub StartCertCheckListener()
		If g_intCertCheckPort <= 0 Then
			Dim objInit As CInitInfo = New CInitInfo(True, "")
			SetInitInfo(True, objInit)
			Exit Sub
		End If
		Dim ipaddr As System.Net.IPAddress = GetIP(g_strIP)
		Dim strError As String = ""
		Try
			g_sckCertCheck = New TcpListener(ipaddr, g_intCertCheckPort)
		Catch ex As Exception
			strError = "Exception creating TcpListener: " & ex.Message
		End Try
		If strError = "" Then
			Try
				g_sckCertCheck.Start()
			Catch ex As Exception
				strError = "Unable to start listening on CertCheck port: " & g_intCertCheckPort & "; Returned error is '" & ex.Message & "'"
			End Try
		End If
		' A failure to bind or start sets g_fShutdown, which also ends Run's polling loop, so the
		' whole service stops rather than running without the cert-check port.
		If strError <> "" Then
			strError = "StartCertCheckListener failed with error: " & strError
			WriteToEventLog(strError, EventLogEntryType.Error)
			WriteToLog(strError, True)
			g_fShutdown = True
			Dim objInit As CInitInfo = New CInitInfo(False, strError)
			SetInitInfo(True, objInit)
			Exit Sub
		Else
			Dim objInit As CInitInfo = New CInitInfo(True, "")
			SetInitInfo(True, objInit)
		End If
		' AcceptTcpClient blocks until a client connects; an exception from it, including the one
		' raised when StopListener stops the socket, is swallowed as fErr, and the loop then
		' rechecks g_fShutdown.
		While Not g_fShutdown
			Dim sckClient As TcpClient = Nothing
			Dim fErr As Boolean = False
			Try
				sckClient = g_sckCertCheck.AcceptTcpClient()
			Catch ex As Exception
				fErr = True
			End Try
			If Not fErr And Not (sckClient Is Nothing) Then
				' The worker gets a Collection with item 1 the client socket, item 2 its own
				' Thread, and item 3 a CDb from GetDbObject, so each client gets its own database
				' object; the local references are cleared once the thread holds the collection.
				Dim thrProcessClient As Thread = New Thread(AddressOf ProcessValidateCertForXmlCommand)
				Dim objCollection As Collection = New Collection()
				objCollection.Add(sckClient)
				objCollection.Add(thrProcessClient)
				Dim objDb As CDb = GetDbObject()
				objCollection.Add(objDb)
				thrProcessClient.Start(objCollection)
				objDb = Nothing
				objCollection = Nothing
				sckClient = Nothing
				thrProcessClient = Nothing
			End If
			If g_fShutdown Then Exit While
		End While
	End Sub

	''' <summary>
	''' Stops the cert-check socket first, then closes the enrollment listener; On Error Resume Next
	''' swallows the error when m_objListener is Nothing or Close throws, so this can be called from
	''' any startup state.
	''' </summary>
	Private Sub StopListener()
		If Not (g_sckCertCheck Is Nothing) Then
			g_sckCertCheck.Stop()
		End If
		On Error Resume Next
		m_objListener.Close()
		On Error GoTo 0
	End Sub

	''' <summary>
	''' Polls g_fShutdown once a second, so a shutdown request takes effect within about one second,
	''' and then stops both listeners.
	''' </summary>
	Private Sub Run()
		While Not g_fShutdown
			Thread.Sleep(1000)
			If g_fShutdown Then Exit While
		End While
		StopListener()
		m_objListener = Nothing
	End Sub

	''' <summary>
	''' Stores the result in one of two slots selected by fCertCheckInit, under g_mInitInfo; a
	''' Nothing argument is ignored, so an earlier result is never cleared.
	''' </summary>
	Public Sub SetInitInfo(ByVal fCertCheckInit As Boolean, ByVal objInit As CInitInfo)
		If objInit Is Nothing Then Exit Sub
		g_mInitInfo.WaitOne()
		If fCertCheckInit Then
			g_objCertCheckInit = objInit
		Else
			g_objInit = objInit
		End If
		g_mInitInfo.ReleaseMutex()
	End Sub

	''' <summary>
	''' Hands back a MakeCopy of the stored result, so the caller never shares the guarded object;
	''' objInit stays Nothing if that slot has not been set yet.
	''' </summary>
	Public Sub GetInitInfo(ByVal fCertCheckInit As Boolean, ByRef objInit As CInitInfo)
		objInit = Nothing
		g_mInitInfo.WaitOne()
		If fCertCheckInit Then
			If Not (g_objCertCheckInit Is Nothing) Then objInit = g_objCertCheckInit.MakeCopy()
		Else
			If Not (g_objInit Is Nothing) Then objInit = g_objInit.MakeCopy()
		End If
		g_mInitInfo.ReleaseMutex()
	End Sub

	''' <summary>
	''' Starts SendNORNETROListenerTransaction on a new thread with a Collection of data, thread,
	''' and message-number array; when m_arrMessageNumbers is Nothing, item 3 is Nothing as well.
	''' </summary>
	Public Sub SendNornetroTransaction(ByVal objData As CListener.CNornetroTransactionData)
		Dim thrTransaction As Thread = New Thread(AddressOf SendNORNETROListenerTransaction)
		Dim objCollection As Collection = New Collection()
		objCollection.Add(objData)
		objCollection.Add(thrTransaction)
		Dim arrMsgNumbers() As Long = Nothing
		If Not (m_arrMessageNumbers Is Nothing) Then
			ReDim arrMsgNumbers(UBound(m_arrMessageNumbers))
			Dim i As Long
			For i = 0 To UBound(m_arrMessageNumbers)
				arrMsgNumbers(i) = m_arrMessageNumbers(i)
			Next i
		End If
		objCollection.Add(arrMsgNumbers)	' making copy because must access this object directly rather than thru a method (ie., a different thread)
		arrMsgNumbers = Nothing
		thrTransaction.Start(objCollection)
		objCollection = Nothing
		thrTransaction = Nothing
	End Sub

	''' <summary>
	''' Same thread-per-transaction pattern as SendNornetroTransaction, but the Collection carries
	''' only the data and the thread, with no message-number array.
	''' </summary>
	Public Sub SendDalrivexTransaction(ByVal objData As CListener.CDalrivexTransactionData)
		Dim thrTransaction As Thread = New Thread(AddressOf SendBraveVanTransaction)
		Dim objCollection As Collection = New Collection()
		objCollection.Add(objData)
		objCollection.Add(thrTransaction)
		thrTransaction.Start(objCollection)
		objCollection = Nothing
		thrTransaction = Nothing
	End Sub

	''' <summary>
	''' Maps each check result to a listener status: only mtValidCert and mtInvalidCert map, so a
	''' certificate that was not found, or one that ended with any other type, is sent as
	''' csUndefined (for example, PIV found with mtCertError gives csUndefined). fIsEmployeeId is
	''' always sent as False. Any exception from the listener, including one raised when it was
	''' never opened, becomes a False result with strError set.
	''' </summary>
	Private Function SendValidateCertResponse(ByVal intClientId As Integer, ByVal objPerson As EnrollListener.IPersonInfo, ByVal fPivCertFound As Boolean, ByVal ePivCertStatus As CCertFunctions.enCertMessageType, ByVal fCardCertFound As Boolean, ByVal eCardCertStatus As CCertFunctions.enCertMessageType, ByVal strCertMsg As String, ByRef strError As String) As Boolean
		strError = ""
		Dim fIsEmployeeId As Boolean = False      ' not input yet !!!
		Dim ePivCertStat As EnrollListener.CertificateStatus = EnrollListener.CertificateStatus.csUndefined
		Dim eCardCertStat As EnrollListener.CertificateStatus = EnrollListener.CertificateStatus.csUndefined
		If fPivCertFound Then
			Select Case ePivCertStatus
				Case CCertFunctions.enCertMessageType.mtValidCert
					ePivCertStat = EnrollListener.CertificateStatus.csValid
				Case CCertFunctions.enCertMessageType.mtInvalidCert
					ePivCertStat = EnrollListener.CertificateStatus.csInvalid
			End Select
		End If
		If fCardCertFound Then
			Select Case eCardCertStatus
				Case CCertFunctions.enCertMessageType.mtValidCert
					eCardCertStat = EnrollListener.CertificateStatus.csValid
				Case CCertFunctions.enCertMessageType.mtInvalidCert
					eCardCertStat = EnrollListener.CertificateStatus.csInvalid
			End Select
		End If
		Try
			m_objListener.SendCertificateResponse(intClientId, objPerson, fIsEmployeeId, ePivCertStat, eCardCertStat, strCertMsg)
		Catch ex As System.Exception
			strError = "SendCertificateResponse exception: " & ex.Message
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Thin wrapper that converts an exception from the listener call into a False result with a
	''' prefixed message.
	''' </summary>
	Private Function SendUpdateCertsResponse(ByVal intClientId As Integer, ByVal objPerson As EnrollListener.IPersonInfo, ByVal fPivCertUpdated As Boolean, ByVal fCardCertUpdated As Boolean, ByVal fUpdateError As Boolean, ByVal strMsg As String, ByRef strError As String) As Boolean
		strError = ""
		Try
			m_objListener.SendUpdateCertsResponse(intClientId, objPerson, fPivCertUpdated, fCardCertUpdated, fUpdateError, strMsg)
		Catch ex As System.Exception
			strError = "SendUpdateCertsResponse exception: " & ex.Message
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Worker thread body. Collection items 1 to 4 are the client id, person info, the Thread, and
	''' a CDb. Every exit path sends a response to the client, writes the accumulated strMsg through
	''' WriteThreadError or WriteAllThreadInfo, and calls DecrementThreadCount to balance the
	''' increment at the top.
	''' </summary>
	Private Sub ProcessValidateCerts(ByVal objCollection As Object)
		Dim strMsg As New StringBuilder()
		strMsg.AppendLine("Processing cert for event received at: " & Now.ToString())
		IncrementThreadCount()
		Dim objColl As Collection = DirectCast(objCollection, Collection)
		Dim intClientId As Integer = CInt(objColl(1))
		Dim objPerson As EnrollListener.IPersonInfo = DirectCast(objColl(2), EnrollListener.IPersonInfo)
		Dim thrProcess As Thread = DirectCast(objColl(3), Thread)
		Dim objDb As CDb = DirectCast(objColl(4), CDb)
		objCollection = Nothing
		Dim strConnectionInfo As String = "(Client Id = '" & intClientId & "')"
		strMsg.AppendLine("Client connection info is: " & strConnectionInfo)

		Dim fPivBase64CertFound As Boolean = False
		Dim fCardBase64CertFound As Boolean = False
		Dim arrPivBase64CertificateBytes() As Byte = Nothing
		Dim arrCardBase64CertificateBytes() As Byte = Nothing
		Dim strError As String = ""
		' A response is sent even when the person info is Nothing, and the success or failure of
		' that send is appended to the logged error.
		If objPerson Is Nothing Then
			strError = "PersonInfo data is NULL"
			Dim strMsg2 As String = ""
			If Not SendValidateCertResponse(intClientId, objPerson, fPivBase64CertFound, CCertFunctions.enCertMessageType.mtUNDEFINED, fCardBase64CertFound, CCertFunctions.enCertMessageType.mtUNDEFINED, "ERROR, " & strError, strMsg2) Then
				strError = strError & vbCrLf & "SendValidateCertResponse failed with error: " & strMsg2
			Else
				strError = strError & vbCrLf & "SendValidateCertResponse completed successfully"
			End If
			WriteThreadError(strMsg, strError, strConnectionInfo)
			strMsg = Nothing
			DecrementThreadCount()
			Exit Sub
		End If
		' At least one certificate must be non-blank; a blank one is skipped later because its
		' found flag stays False.
		If objPerson.PIVAuthCertificate = "" And objPerson.CardAuthCertificate = "" Then
			strError = "PIVAuthCertificate and CardAuthCertificate values are both blank"
			Dim strMsg2 As String = ""
			If Not SendValidateCertResponse(intClientId, objPerson, fPivBase64CertFound, CCertFunctions.enCertMessageType.mtUNDEFINED, fCardBase64CertFound, CCertFunctions.enCertMessageType.mtUNDEFINED, strError, strMsg2) Then
				strError = strError & vbCrLf & "SendValidateCertResponse failed with error: " & strMsg2
			Else
				strError = strError & vbCrLf & "SendValidateCertResponse completed successfully"
			End If
			WriteThreadError(strMsg, strError, strConnectionInfo)
			strMsg = Nothing
			DecrementThreadCount()
			Exit Sub
		End If
		' The found flag is set before decoding, so a decode failure is reported to the client as
		' a present certificate with undefined status.
		If objPerson.PIVAuthCertificate <> "" Then
			fPivBase64CertFound = True
			Try
				arrPivBase64CertificateBytes = Convert.FromBase64String(objPerson.PIVAuthCertificate)
			Catch ex As Exception
				strError = "Exception converting PIVAuthCertificate Base64Certificate string: FromBase64String exception: " & ex.Message
				Dim strMsg2 As String = ""
				If Not SendValidateCertResponse(intClientId, objPerson, fPivBase64CertFound, CCertFunctions.enCertMessageType.mtUNDEFINED, fCardBase64CertFound, CCertFunctions.enCertMessageType.mtUNDEFINED, strError, strMsg2) Then
					strError = strError & vbCrLf & "SendValidateCertResponse failed with error: " & strMsg2
				Else
					strError = strError & vbCrLf & "SendValidateCertResponse completed successfully"
				End If
				WriteThreadError(strMsg, strError, strConnectionInfo)
				strMsg = Nothing
				DecrementThreadCount()
				Exit Sub
			End Try
		End If
		If objPerson.CardAuthCertificate <> "" Then
			fCardBase64CertFound = True
			Try
				arrCardBase64CertificateBytes = Convert.FromBase64String(objPerson.CardAuthCertificate)
			Catch ex As Exception
				strError = "Exception converting CardAuthCertificate Base64Certificate string: FromBase64String exception: " & ex.Message
				Dim strMsg2 As String = ""
				If Not SendValidateCertResponse(intClientId, objPerson, fPivBase64CertFound, CCertFunctions.enCertMessageType.mtUNDEFINED, fCardBase64CertFound, CCertFunctions.enCertMessageType.mtUNDEFINED, strError, strMsg2) Then
					strError = strError & vbCrLf & "SendValidateCertResponse failed with error: " & strMsg2
				Else
					strError = strError & vbCrLf & "SendValidateCertResponse completed successfully"
				End If
				WriteThreadError(strMsg, strError, strConnectionInfo)
				strMsg = Nothing
				DecrementThreadCount()
				Exit Sub
			End Try
		End If
		If arrPivBase64CertificateBytes Is Nothing And arrCardBase64CertificateBytes Is Nothing Then
			strError = "NULL data returned after converting Base64Certificate strings"
			Dim strMsg2 As String = ""
			If Not SendValidateCertResponse(intClientId, objPerson, fPivBase64CertFound, CCertFunctions.enCertMessageType.mtUNDEFINED, fCardBase64CertFound, CCertFunctions.enCertMessageType.mtUNDEFINED, strError, strMsg2) Then
				strError = strError & vbCrLf & "SendValidateCertResponse failed with error: " & strMsg2
			Else
				strError = strError & vbCrLf & "SendValidateCertResponse completed successfully"
			End If
			WriteThreadError(strMsg, strError, strConnectionInfo)
			strMsg = Nothing
			DecrementThreadCount()
			Exit Sub
		End If

		Dim strPivCertName As String = ""
		Dim strPivCertMsg As String = ""
		Dim strCardCertName As String = ""
		Dim strCardCertMsg As String = ""
		Dim ePivCertMsgType As CCertFunctions.enCertMessageType
		Dim eCardCertMsgType As CCertFunctions.enCertMessageType

		' Pass 1 checks PIV and pass 2 checks Card through the same code, and a certificate that
		' was not supplied is skipped. Results are copied into the per-type variables before the
		' error test, so if the Card check fails the error response still carries the PIV status
		' already obtained.
		For i As Integer = 1 To 2
			Dim fFound As Boolean = False
			Dim arrBase64CertificateBytes() As Byte = Nothing
			Dim strAuthType As String = ""
			If i = 1 Then
				strAuthType = "PIV"
				strMsg.AppendLine("About to check PIV AuthCert certificate...")
				arrBase64CertificateBytes = arrPivBase64CertificateBytes
				fFound = fPivBase64CertFound
			Else
				strAuthType = "Card"
				strMsg.AppendLine("About to check Card AuthCert certificate...")
				arrBase64CertificateBytes = arrCardBase64CertificateBytes
				fFound = fCardBase64CertFound
			End If
			If fFound Then
				Dim strCertName As String = ""
				Dim strCertMsg As String = ""
				Dim eCertMsgType As CCertFunctions.enCertMessageType
				Dim strCertError As String = ""
				' The API is chosen by g_eCheckCertApi, and for Evsator the protocol by
				' g_eCheckCertType. An unknown value is treated like a failed check.
				If g_eCheckCertApi = enCheckCertApi.cmCorestreet Then
					If Not CCertFunctions.CheckCertWithCorestreet(GetCertValidatorFile(), arrBase64CertificateBytes, strCertName, strCertMsg, eCertMsgType, strError) Then
						strCertError = "CheckCertWithCorestreet failed with error: " & strError
					End If
				ElseIf g_eCheckCertApi = enCheckCertApi.cmEvsator Then
					If g_eCheckCertType = enCheckCertType.ctOcsp Then
						If Not CEvsaTor.CheckCertWithOCSP(GetCertValidatorFile(), arrBase64CertificateBytes, g_strEvsatorLicense, g_arrEvsatorOcspUrls, strCertName, strCertMsg, eCertMsgType, strError, CStr(g_intEvsatorTimeout), 0L, "", "") Then
							strCertError = "CheckCertWithOCSP failed with error: " & strError
						End If
					ElseIf g_eCheckCertType = enCheckCertType.ctScvp Then
						If Not CEvsaTor.CheckCertWithSCVP(GetCertValidatorFile(), arrBase64CertificateBytes, g_strEvsatorLicense, g_strEvsatorScvpUrl, strCertName, strCertMsg, eCertMsgType, strError, CStr(g_intEvsatorTimeout)) Then
							strCertError = "CheckCertWithSCVP failed with error: " & strError
						End If
					Else
						strCertError = "Unexpected error: unrecognized CheckCertType value '" & g_eCheckCertType.ToString() & "'"
					End If
				Else
					strCertError = "Unexpected error: unrecognized CheckCertApi value '" & g_eCheckCertApi.ToString() & "'"
				End If
				If i = 1 Then
					strPivCertName = strCertName
					strPivCertMsg = strCertMsg
					ePivCertMsgType = eCertMsgType
				Else
					strCardCertName = strCertName
					strCardCertMsg = strCertMsg
					eCardCertMsgType = eCertMsgType
				End If
				' A checker failure logs an error event to Velocity through objDb, sends the
				' statuses gathered so far, and ends the thread; when the PIV check fails, the
				' Card certificate is never checked.
				If strCertError <> "" Then
					strError = "ERROR checking " & strAuthType & " AuthCert certificate: " & strCertError
					Dim strMsg2 As String = ""
					If Not LogCheckCertErrorToVelocity(objDb, New CCertCheckEvent.CCertCheckErrorEvent("EnrollmentListener", strCertError), strMsg2) Then
						strError = strError & vbCrLf & "LogCheckCertErrorToVelocity failed: " & strMsg2
					End If
					Dim strMsg3 As String = ""
					If Not SendValidateCertResponse(intClientId, objPerson, fPivBase64CertFound, ePivCertMsgType, fCardBase64CertFound, eCardCertMsgType, strError, strMsg3) Then
						strError = strError & vbCrLf & "SendValidateCertResponse failed with error: " & strMsg3
					Else
						strError = strError & vbCrLf & "SendValidateCertResponse completed successfully"
					End If
					WriteThreadError(strMsg, strError, strConnectionInfo)
					strMsg = Nothing
					DecrementThreadCount()
					Exit Sub
				End If
			End If
		Next i
		' strCertFoundMsg, holding name and message, is what the client receives; strLogCertMsg
		' also includes the message type and goes only into the thread log.
		Dim strCertFoundMsg As New StringBuilder()
		Dim strLogCertMsg As New StringBuilder()
		If fPivBase64CertFound Then strCertFoundMsg.AppendLine("PIV CertCheck returned CertName='" & strPivCertName & "'; CertMessage='" & strPivCertMsg & "'")
		If fPivBase64CertFound Then strLogCertMsg.AppendLine("PIV CertCheck returned CertName='" & strPivCertName & "'; CertMessage='" & strPivCertMsg & "'; CertMsgType='" & CCertFunctions.GetCertMessageTypeString(ePivCertMsgType) & "'")
		If fCardBase64CertFound Then strCertFoundMsg.AppendLine("Card CertCheck returned CertName='" & strCardCertName & "'; CertMessage='" & strCardCertMsg & "'")
		If fCardBase64CertFound Then strLogCertMsg.AppendLine("Card CertCheck returned CertName='" & strCardCertName & "'; CertMessage='" & strCardCertMsg & "'; CertMsgType='" & CCertFunctions.GetCertMessageTypeString(eCardCertMsgType) & "'")
		strMsg.Append(strLogCertMsg.ToString())
		' Each checked certificate logs at most one event, chosen by its message type; any other
		' type logs nothing. A logging failure is noted in the thread log but does not stop the
		' response.
		If fPivBase64CertFound Then
			Dim objCertCheckEvent As CCertCheckEvent = Nothing
			Select Case ePivCertMsgType
				Case CCertFunctions.enCertMessageType.mtCertError
					objCertCheckEvent = New CCertCheckEvent.CCertCheckErrorEvent("EnrollmentListener", "PIV CheckCert returned error: " & strPivCertMsg)
				Case CCertFunctions.enCertMessageType.mtInvalidCert
					objCertCheckEvent = New CCertCheckEvent.CInvalidCertEvent("EnrollmentListener", "PIV", strPivCertName)
				Case CCertFunctions.enCertMessageType.mtValidCert
					objCertCheckEvent = New CCertCheckEvent.CValidCertEvent("EnrollmentListener", "PIV", strPivCertName)
			End Select
			If Not (objCertCheckEvent Is Nothing) Then
				Dim strMsg2 As String = ""
				If Not LogCertCheckEventToVelocity(objDb, objCertCheckEvent, strMsg2) Then
					strMsg.AppendLine("ERROR!  LogCertCheckEventToVelocity failed for PIV cert with error: " & strMsg2)
				End If
			End If
		End If
		If fCardBase64CertFound Then
			Dim objCertCheckEvent As CCertCheckEvent = Nothing
			Select Case eCardCertMsgType
				Case CCertFunctions.enCertMessageType.mtCertError
					objCertCheckEvent = New CCertCheckEvent.CCertCheckErrorEvent("EnrollmentListener", "CardAuth CheckCert returned error: " & strCardCertMsg)
				Case CCertFunctions.enCertMessageType.mtInvalidCert
					objCertCheckEvent = New CCertCheckEvent.CInvalidCertEvent("EnrollmentListener", "CardAuth", strCardCertName)
				Case CCertFunctions.enCertMessageType.mtValidCert
					objCertCheckEvent = New CCertCheckEvent.CValidCertEvent("EnrollmentListener", "CardAuth", strCardCertName)
			End Select
			If Not (objCertCheckEvent Is Nothing) Then
				Dim strMsg2 As String = ""
				If Not LogCertCheckEventToVelocity(objDb, objCertCheckEvent, strMsg2) Then
					strMsg.AppendLine("ERROR!  LogCertCheckEventToVelocity failed for CardAuth cert with error: " & strMsg2)
				End If
			End If
		End If

		' Final response: a send failure is logged through WriteThreadError, while success goes
		' through WriteAllThreadInfo together with the whole processing trace.
		Dim strResponseError As String = ""
		If Not SendValidateCertResponse(intClientId, objPerson, fPivBase64CertFound, ePivCertMsgType, fCardBase64CertFound, eCardCertMsgType, strCertFoundMsg.ToString(), strResponseError) Then
			strError = "SendValidateCertResponse failed with error: " & strResponseError
			WriteThreadError(strMsg, strError, strConnectionInfo)
			strMsg = Nothing
			DecrementThreadCount()
			Exit Sub
		Else
			strMsg.AppendLine("SendValidateCertResponse completed successfully")
		End If
		WriteAllThreadInfo(strMsg)
		strMsg = Nothing
		DecrementThreadCount()
	End Sub

End Class
