' Runs a scheduled pass that validates the certificates stored for users' credentials and acts on
' each outcome. CheckAllUserCredentialCertificates loads certificates grouped by host user through
' GetUserCredentialCertificates and passes each one to CheckUserCredentialCertificate. It then
' writes cert status, certificate-log and event-log entries, and enables, disables, suspends or
' unsuspends credentials according to the configured actions. The steps share globals: g_iBatchID
' is set per certificate before validation, CheckUserCredentialCertificate sets g_iLogID, and
' later UpdateValidationAction calls use that id. Option Strict Off lets CheckCertWithCorestreet
' call a validator object loaded from an assembly file through late binding.
Option Strict Off
Option Explicit On

Imports System.Text
Imports CertSdk

''' <summary>
''' Holds the certificate data types and the routines of the pass. Every routine here is Shared and
''' works through globals such as g_objDb and the configured g_e* options, so no CCert instance is
''' ever needed.
''' </summary>
Friend Class CCert


	''' <summary>
	''' Kind of stored certificate, taken from the CertificateType column. ctUNDEFINED is kept for
	''' rows whose type text matches neither known name; such certificates are still loaded and
	''' checked, and appear in logs with the label "UNDEFINED".
	''' </summary>
	Public Enum enAuthCertType
		ctUNDEFINED
		ctPIV
		ctCard
	End Enum

	''' <summary>
	''' Outcome class reported by a validator. GetCertMsgTypeString has text only for mtValidCert,
	''' mtInvalidCert and mtCertError. CheckAllUserCredentialCertificates treats mtWarning like a
	''' valid result, while OLD_CheckCredentialCertificates sends it to its unrecognized-type
	''' branch.
	''' </summary>
	Public Enum enCertMessageType
		mtUNDEFINED
		mtValidCert
		mtInvalidCert
		mtCertError
		mtWarning
	End Enum


	''' <summary>
	''' Credential state read from the FICAMState column when g_VelocityFICAMMode is set. With
	''' default enum numbering eUNDEFINED is 0 and eDisabled through eInvalid are 1 to 5, which is
	''' the numbering the before and after ficamstate log lines print.
	''' </summary>
	Public Enum enFICAMState
		eUNDEFINED
		eDisabled
		eSuspended
		eRevoked
		eValid
		eInvalid
	End Enum


	''' <summary>
	''' Result handed from CheckUserCredentialCertificate to its caller. A non-empty
	''' m_strCheckCertError sends the caller down its error path whatever m_eCertMsgType says; only
	''' an empty one lets m_eCertMsgType choose the credential action.
	''' </summary>
	Public Class CCheckCertResult

		''' <summary>
		''' m_strCertName and m_strCertMsg are the validator's own outputs and are passed unchanged
		''' into SaveCredentialCertificateLog and into some event texts.
		''' </summary>
		Public m_strCertName As String
		Public m_strCertMsg As String
		Public m_eCertMsgType As enCertMessageType
		Public m_strCheckCertError As String

		Public Sub New(strCertName As String, strCertMsg As String, eCertMsgType As enCertMessageType, strCheckCertError As String)
			Me.m_strCertName = strCertName
			Me.m_strCertMsg = strCertMsg
			Me.m_eCertMsgType = eCertMsgType
			Me.m_strCheckCertError = strCheckCertError
		End Sub

	End Class

	''' <summary>
	''' One host user together with all of that user's certificates. GetUserCredentialCertificates
	''' creates it with Nothing for the array and fills m_arrCertData only after every row has been
	''' grouped.
	''' </summary>
	Public Class CUserCertificateData

		Public m_intHostUserId As Integer
		Public m_strFirstName As String
		Public m_strLastName As String
		''' <summary>
		''' Zero-based and in the order the rows arrived; CheckAllUserCredentialCertificates reads
		''' it as index lngCount - 1 for lngCount running from 1 to CertCount.
		''' </summary>
		Public m_arrCertData() As CCert.CCertificateData

		Public Sub New(ByVal intHostUserId As Integer, ByVal strFirstName As String, ByVal strLastName As String, ByVal arrCertData() As CCertificateData)
			Me.m_intHostUserId = intHostUserId
			Me.m_strFirstName = strFirstName
			Me.m_strLastName = strLastName
			Me.m_arrCertData = arrCertData
		End Sub

		''' <summary>
		''' Returns 0 instead of throwing when the array was never filled, so a For 1 To CertCount
		''' loop simply runs no iterations for such a user.
		''' </summary>
		Public Function CertCount() As Integer
			If Me.m_arrCertData IsNot Nothing Then
				Return Me.m_arrCertData.Length
			Else
				Return 0
			End If
		End Function

	End Class

	''' <summary>
	''' One stored certificate: owning host user, raw certificate bytes, type, validation profile
	''' and the state read when it was loaded.
	''' </summary>
	Public Class CCertificateData
		''' <summary>
		''' This form leaves m_eficamstate at its initializer value eUNDEFINED;
		''' GetCredentialCertificates uses it with profile 0.
		''' </summary>
		Public Sub New(ByVal intHostUserId As Integer, ByVal bData() As Byte, ByVal [eType] As enAuthCertType, ByVal ProfileID As Long)
			m_intHostUserId = intHostUserId
			m_bData = bData
			Me.m_eType = eType
			Me.m_ProfileID = ProfileID
		End Sub

		''' <summary>
		''' Used by GetUserCredentialCertificates. eFICAMState is the state stored before this pass,
		''' which the invalid-certificate actions later compare against to decide whether to send an
		''' event.
		''' </summary>
		Public Sub New(ByVal intHostUserId As Integer, ByVal bData() As Byte, ByVal [eType] As enAuthCertType, ByVal ProfileID As Long, ByVal eFICAMState As enFICAMState)
			m_intHostUserId = intHostUserId
			m_bData = bData
			Me.m_eType = eType
			Me.m_ProfileID = ProfileID
			m_eficamstate = eFICAMState
		End Sub


		Public m_intHostUserId As Integer
		''' <summary>
		''' Raw certificate bytes. They go to the validators, are hex-logged through getHexString,
		''' and are handed to objCertHandler when cert records are updated or the matching
		''' credential is looked up.
		''' </summary>
		Public m_bData() As Byte = Nothing
		Public m_eType As enAuthCertType
		''' <summary>
		''' Validation profile id, 0 outside FICAM mode and for every certificate from
		''' GetCredentialCertificates. It selects per-profile settings such as PAKPolicy or CAKEKU
		''' and is passed to StartValidationLog and to the OCSP and CPV checks.
		''' </summary>
		Public m_ProfileID As Long
		''' <summary>
		''' Assigned only by the constructors, so during a pass it keeps the state read at load time
		''' even after UpdateFICAMState has written a new state for the user.
		''' </summary>
		Public m_eficamstate As enFICAMState = enFICAMState.eUNDEFINED
	End Class

	'----------------------------------------------------------------------------------------
	Public Shared Sub OLD_CheckCredentialCertificates()
		'check all user certificates
		Dim arrData() As CCertificateData = Nothing
		' Flat-list pass: each certificate from GetCredentialCertificates is validated and acted
		' on by itself, so a user with one invalid and one valid certificate can have credentials
		' disabled for the first and enabled for the second in the same pass. strLocalError is
		' used for the begin and finished events; strError is shared by the validators and
		' credential calls and is cleared after the credential lookups and calls that fail.
		Dim strLocalError As String = ""
		Dim strError As String = ""

		LogMsg("Checking certificates at: " & Now.ToString, True)

		'log event to event log
		If (LogSchedulerEventToVelocity(g_objDb, New CCertSchedulerEvent.CBeginningCertChecks("ScheduledCertCheck"), strLocalError) = False) Then
			LogError("ERROR; LogSchedulerEventToVelocity failed: " & strLocalError, True, True)
			'continue
		End If

		'GetCredentialCertificates depends on MyGlobals.g_eCheckUserCertType to decide which certificates to retrieve
		GetCredentialCertificates(arrData)
		' An empty result arrives as Nothing, because GetCredentialCertificates only allocates the
		' array when at least one row qualified. The finished event is still written on this path,
		' so the begin event logged above is followed by a finished event here too.
		If (arrData Is Nothing) Then
			LogMsg("No certificates found", True)

			'log event to event log
			If (LogSchedulerEventToVelocity(g_objDb, New CCertSchedulerEvent.CFinishedCertChecks("ScheduledCertCheck"), strLocalError) = False) Then
				LogError("ERROR; LogSchedulerEventToVelocity failed: " & strLocalError, True, True)
				'continue
			End If

			LogMsg("", True)
			Exit Sub
		End If
		' Singular or plural wording only; the count itself is the array length.
		If (arrData.Length = 1) Then
			LogMsg(arrData.Length & " certificate found", True)
		Else
			LogMsg(arrData.Length & " certificates found", True)
		End If
		Dim objCert As CCertificateData
		Dim lngCount As Long = 0
		' lngCount numbers certificates from 1 and is used only in log lines.
		For Each objCert In arrData
			lngCount = lngCount + 1
			LogMsg("Checking certificate #" & lngCount & " at: " & Now.ToString, True)

			' g_fShutdown is read once per certificate before any work on it, so a shutdown
			' request lets the current certificate finish, skips the rest, and still reaches the
			' finished event after the loop.
			If (g_fShutdown) Then
				LogMsg("Exiting early from checking certificate #" & lngCount & "; time to shutdown...", True)
				Exit For
			End If

			Dim strDbError As String = ""
			Dim strCertAction As String = ""
			Dim strDesc As String = ""
			Dim strCertName As String = ""
			Dim strCertMsg As String = ""
			Dim eCertMsgType As enCertMessageType = enCertMessageType.mtUNDEFINED
			Dim strCheckCertError As String = ""
			Dim strAuthCertTypeValue As String = ""
			' The text label is used only in log lines and event texts; unknown types are still
			' validated.
			Select Case (objCert.m_eType)
				Case enAuthCertType.ctPIV
					strAuthCertTypeValue = "PIV"
				Case enAuthCertType.ctCard
					strAuthCertTypeValue = "CardAuth"
				Case Else
					strAuthCertTypeValue = "UNDEFINED"
			End Select

			' The validator comes from g_eCheckCertApi and, for cmEvsator, from g_eCheckCertType.
			' This path passes profile 0 and empty policy and EKU arguments to CheckCertWithOCSP,
			' and a ctCPV setting falls into the Case Else below.
			If (g_eCheckCertApi = enCheckCertApi.cmCorestreet) Then
				'check the cert
				If (CheckCertWithCorestreet(GetCertValidatorFile(), objCert.m_bData, strCertName, strCertMsg, eCertMsgType, strError) = False) Then
					strCheckCertError = "CheckCertWithCorestreet failed with error: " & strError
				End If
			ElseIf (g_eCheckCertApi = enCheckCertApi.cmEvsator) Then

				Select Case (g_eCheckCertType)
					Case enCheckCertType.ctOcsp
						'check the cert
						If (CEvsaTor.CheckCertWithOCSP(GetCertValidatorFile(), objCert.m_bData, g_strEvsatorLicense, g_arrEvsatorOcspUrls, strCertName, strCertMsg, eCertMsgType, strError, g_intEvsatorTimeout, 0, "", "") = False) Then
							strCheckCertError = "CheckCertWithOCSP failed with error: " & strError
						End If
					Case enCheckCertType.ctScvp
						'check the cert
						If (CEvsaTor.CheckCertWithSCVP(GetCertValidatorFile(), objCert.m_bData, g_strEvsatorLicense, g_strEvsatorScvpUrl, strCertName, strCertMsg, eCertMsgType, strError, g_intEvsatorTimeout) = False) Then
							strCheckCertError = "CheckCertWithSCVP failed with error: " & strError
						End If
					' An unrecognized check type, like an unrecognized API below, returns from the
					' whole routine at once: the remaining certificates are not checked and no
					' finished event is logged.
					Case Else
						strError = "Unexpected error: unrecognized CheckCertType value '" & g_eCheckCertType.ToString & "'"
						LogMsg(strError, True)
						LogMsg("", True)
						Exit Sub
				End Select
			Else
				strError = "Unexpected error: unrecognized CheckCertApi value '" & g_eCheckCertApi.ToString & "'"
				LogMsg(strError, True)
				LogMsg("", True)
				Exit Sub
			End If
			' A failed validator call is recorded with type mtUNDEFINED and action "No action
			' taken". Continue For then skips both the action dispatch and the shared save at the
			' end of the loop body, so exactly one certificate-log row is written for this
			' certificate.
			If (strCheckCertError <> "") Then
				strDesc = "CheckCert failed checking cert data for host user id '" & objCert.m_intHostUserId & "' and cert type '" & strAuthCertTypeValue & "': " & strCheckCertError
				LogMsg(strDesc, True)

				'log event to event log
				Dim strLocalError2 As String = ""
				If (LogCertCheckEventToVelocity(g_objDb, New CCertCheckEvent.CCertCheckErrorEvent("ScheduledCertCheck", strDesc), strLocalError2) = False) Then
					strLocalError2 = "ERROR, LogCertCheckEventToVelocity failed: " & strLocalError2
					LogError(strLocalError2, True, True)
					'continue
				End If

				strCertAction = "No action taken"

				'save this event to Credential_Certificate_Log
				g_objDb.SaveCredentialCertificateLog(objCert.m_intHostUserId, strCertName, strCertMsg, enCertMessageType.mtUNDEFINED, strCertAction, strDesc, strDbError)
				If (strDbError <> "") Then
					LogMsg("ERROR; SaveCredentialCertificateLog failed for host user id '" & objCert.m_intHostUserId & "' and cert type '" & strAuthCertTypeValue & "' with error: " & strDbError, True)
					'continue
				End If
				Continue For
			End If
			' mtWarning and mtUNDEFINED both give an empty CertMsgType text in the log line below.
			Dim strCertResult As String = GetCertMsgTypeString(eCertMsgType)
			LogMsg("CheckCert returned data for host user id '" & objCert.m_intHostUserId & "' and cert type '" & strAuthCertTypeValue & "' is: CertName=" & strCertName & ", CertMsgType=" & strCertResult & ", CertMsg=" & strCertMsg, True)
			' Dispatch on the outcome: invalid runs the inactive action, valid the active action,
			' cert error only logs, and any other type, mtWarning included, is reported as
			' unrecognized. Every branch falls through to the single SaveCredentialCertificateLog
			' call after the If.
			If (eCertMsgType = enCertMessageType.mtInvalidCert) Then
				'log event to event log
				Dim objEvent As CCertCheckEvent.CInvalidCertEvent
				objEvent = New CCertCheckEvent.CInvalidCertEvent("ScheduledCertCheck", strAuthCertTypeValue, strCertName)
				Dim strLocalError2 As String = ""
				If (LogCertCheckEventToVelocity(g_objDb, objEvent, strLocalError2) = False) Then
					strLocalError2 = "ERROR, LogCertCheckEventToVelocity failed: " & strLocalError2
					LogError(strLocalError2, True, True)
					'continue
				End If

				' g_eInactiveAction decides what an invalid certificate does to the user's
				' credentials; any unrecognized value is logged and leaves credentials untouched.
				Select Case (g_eInactiveAction)
					Case enInactiveCertAction.caDoNothing
						LogMsg("Invalid certificate found; no action will be taken", True)
						strCertAction = "Invalid certificate found; InactiveCertAction=DoNothing, so no action will be taken"

					Case enInactiveCertAction.caDisable
						Dim arrCredData() As CDb.CCredentialData = Nothing
						Dim strCredentialIds As String = ""
						Dim strQuery As String = ""
						Dim objError As CCertSchedulerEvent.CDisableCredentialError = Nothing
						Dim fCanContinue As Boolean = False
						' g_eCredentialDescription picks the lookup: cdAll asks
						' GetAllActiveCredentials and cdPiv asks GetActivePIVCredentials, both
						' given g_strIgnoreCredentialDescription. A failed lookup or an unknown
						' setting builds objError, which is logged once below, and leaves
						' fCanContinue False.
						If (g_eCredentialDescription = enCredentialDescription.cdAll) Then
							If (g_objDb.GetAllActiveCredentials(objCert.m_intHostUserId, g_strIgnoreCredentialDescription, arrCredData, strCredentialIds, strQuery, strError) = False) Then
								LogMsg("ERROR; GetAllActiveCredentials failed with error: " & strError, True)
								strCertAction = "Invalid certificate found; InactiveCertAction=Disable, but GetAllActiveCredentials failed.  No action taken"
								strDesc = "GetAllActiveCredentials failed with error: " & strError
								objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", -1, strDesc)

								strError = ""	' reset so we can proceed to save the db log below
							Else
								fCanContinue = True
							End If
						ElseIf (g_eCredentialDescription = enCredentialDescription.cdPiv) Then
							If (g_objDb.GetActivePIVCredentials(objCert.m_intHostUserId, g_strIgnoreCredentialDescription, arrCredData, strCredentialIds, strQuery, strError) = False) Then
								LogMsg("ERROR; GetActivePIVCredentials failed with error: " & strError, True)
								strCertAction = "Invalid certificate found; InactiveCertAction=Disable, but GetActivePIVCredentials failed.  No action taken"
								strDesc = "GetActivePIVCredentials failed with error: " & strError
								objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", -1, strDesc)

								strError = ""	' reset so we can proceed to save the db log below
							Else
								fCanContinue = True
							End If
						Else
							LogMsg("ERROR, unrecognized g_eCredentialDescription value found: " & g_eCredentialDescription.ToString, True)
							strDesc = "Unexpected error; unrecognized value set for CredentialDescription"
							strCertAction = "No action taken"
							objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", -1, strDesc)
						End If
						' Logs the lookup error as a scheduler event and clears objError; the loop
						' below assigns a fresh error object for each credential that fails.
						If (objError IsNot Nothing) Then
							'log event to event log
							If (LogSchedulerEventToVelocity(g_objDb, objError, strLocalError2) = False) Then
								strLocalError2 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError2
								LogError(strLocalError2, True, True)
								'continue
							End If
							objError = Nothing
						End If
						' Exit Select jumps past the rest of caDisable straight to the
						' SaveCredentialCertificateLog call, keeping the strCertAction and strDesc
						' set by the failure above.
						If (fCanContinue = False) Then
							Exit Select
						End If
						' Nothing from the lookup means no matching active credential; the query
						' text is logged so the selection can be checked afterwards.
						If (arrCredData Is Nothing) Then
							LogMsg("No active credentials were found for host user id '" & objCert.m_intHostUserId & "'; no credentials will be disabled", True)
							LogMsg("Executed sql query: " + strQuery, True)
							strCertAction = "Invalid certificate found; InactiveCertAction=Disable, but no active credential ids were found for this user"
							Exit Select
						End If

						LogMsg("The following active credentials were found for host user id '" & objCert.m_intHostUserId & "': " & strCredentialIds, True)
						LogMsg("Executed sql query: " + strQuery, True)
						' The two builders split the outcome per credential: failures go to
						' sbActionFailed, successes to sbActionOk, each entry formatted
						' id='N',hostDescription='D' and separated by "; " through the emptiness
						' test before each append. Example: credentials 5 and 7, where 5 fails and
						' 7 is disabled, give a strDesc listing id='5' and a strCertAction listing
						' id='7'; if every call fails, strCertAction stays empty.
						Dim sbActionFailed As New System.Text.StringBuilder()
						Dim sbActionOk As New System.Text.StringBuilder()
						Dim objCred As CDb.CCredentialData
						For Each objCred In arrCredData
							' Each credential is disabled by its own CApi call using the
							' database's server name, database name and app role password; a
							' failure is logged as an event and the loop moves on to the next
							' credential.
							If (CApi.DisableCredential(g_objDb.m_strSqlServerName, g_objDb.m_strDbName, g_objDb.m_strAppRolePassword, objCert.m_intHostUserId, objCred.m_intId, strError) = False) Then
								LogMsg("ERROR, DisableCredential failed for credential id '" & objCred.m_intId & "' and hostDescription '" & objCred.m_strHostDescription & "' with error: " & strError, True)
								objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", objCred.m_intId, "DisableCredential failed: " & strError)
								'log event to event log
								If (LogSchedulerEventToVelocity(g_objDb, objError, strLocalError2) = False) Then
									strLocalError2 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError2
									LogError(strLocalError2, True, True)
									'continue
								End If
								objError = Nothing
								strError = ""	' reset so we can proceed to save the db log below
								If (sbActionFailed.ToString() <> "") Then
									sbActionFailed.Append("; ")
								End If
								sbActionFailed.Append("id='" & objCred.m_intId & "',hostDescription='" & objCred.m_strHostDescription & "'")
							Else
								LogMsg("Successfully disabled credential id '" & objCred.m_intId & "' with hostDescription '" & objCred.m_strHostDescription & "' for host user id '" & objCert.m_intHostUserId & "'", True)
								' A success raises a CCredentialDisabled event carrying both the
								' credential id and the host user id.
								Dim objMsg As New CCertSchedulerEvent.CCredentialDisabled("ScheduledCertCheck", objCred.m_intId, objCert.m_intHostUserId)
								'log event to event log
								If (LogSchedulerEventToVelocity(g_objDb, objMsg, strLocalError2) = False) Then
									strLocalError2 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError2
									LogError(strLocalError2, True, True)
									'continue
								End If
								objMsg = Nothing
								If (sbActionOk.ToString() <> "") Then
									sbActionOk.Append("; ")
								End If
								sbActionOk.Append("id='" & objCred.m_intId & "',hostDescription='" & objCred.m_strHostDescription & "'")
							End If
						Next objCred
						' strDesc is replaced only when at least one call failed, otherwise it
						' keeps its empty start value for this certificate.
						If (sbActionFailed.ToString() <> "") Then
							strDesc = "Invalid certificate found; InactiveCertAction=Disable but DisableCredential failed when trying to disable the following credential ids: " & sbActionFailed.ToString()
						End If
						If (sbActionOk.ToString() <> "") Then
							strCertAction = "Invalid certificate found; InactiveCertAction=Disable -- the following credential ids were successfully disabled: " & sbActionOk.ToString()
						End If

					Case Else
						LogMsg("ERROR, unrecognized g_eInactiveAction value found: " & g_eInactiveAction.ToString, True)
						strDesc = "Unexpected error; unrecognized value set for InactiveCertAction"
						strCertAction = "No action taken"
				End Select
			ElseIf (eCertMsgType = enCertMessageType.mtValidCert) Then
				'log event to event log
				Dim objEvent As CCertCheckEvent.CValidCertEvent
				objEvent = New CCertCheckEvent.CValidCertEvent("ScheduledCertCheck", strAuthCertTypeValue, strCertName)
				Dim strLocalError2 As String = ""
				If (LogCertCheckEventToVelocity(g_objDb, objEvent, strLocalError2) = False) Then
					strLocalError2 = "ERROR, LogCertCheckEventToVelocity failed: " & strLocalError2
					LogError(strLocalError2, True, True)
					'continue
				End If

				' Mirror of the disable branch for valid certificates: caEnable looks up inactive
				' credentials, all of them or only PIV ones by g_eCredentialDescription, and
				' enables each one, raising CCredentialEnabled or CEnableCredentialError events.
				Select Case (g_eActiveAction)
					Case enActiveCertAction.caDoNothing
						LogMsg("Valid certificate found; no action will be taken", True)
						strCertAction = "Valid certificate found; ActiveCertAction=DoNothing, so no action will be taken"

					Case enActiveCertAction.caEnable
						Dim arrCredData() As CDb.CCredentialData = Nothing
						Dim strCredentialIds As String = ""
						Dim strQuery As String = ""
						Dim objError As CCertSchedulerEvent.CEnableCredentialError = Nothing
						Dim fCanContinue As Boolean = False
						If (g_eCredentialDescription = enCredentialDescription.cdAll) Then
							If (g_objDb.GetAllInactiveCredentials(objCert.m_intHostUserId, g_strIgnoreCredentialDescription, arrCredData, strCredentialIds, strQuery, strError) = False) Then
								LogMsg("ERROR, GetAllInactiveCredentials failed with error: " & strError, True)
								strCertAction = "Valid certificate found; ActiveCertAction=Enable, but GetAllInactiveCredentials failed.  No action taken"
								strDesc = "GetAllInactiveCredentials failed with error: " & strError
								objError = New CCertSchedulerEvent.CEnableCredentialError("ScheduledCertCheck", -1, strDesc)

								strError = ""	' reset so we can proceed to save the db log below
							Else
								fCanContinue = True
							End If
						ElseIf (g_eCredentialDescription = enCredentialDescription.cdPiv) Then
							If (g_objDb.GetInactivePIVCredentials(objCert.m_intHostUserId, g_strIgnoreCredentialDescription, arrCredData, strCredentialIds, strQuery, strError) = False) Then
								LogMsg("ERROR, GetInactivePIVCredentials failed with error: " & strError, True)
								strCertAction = "Valid certificate found; ActiveCertAction=Enable, but GetInactivePIVCredentials failed.  No action taken"
								strDesc = "GetInactivePIVCredentials failed with error: " & strError
								objError = New CCertSchedulerEvent.CEnableCredentialError("ScheduledCertCheck", -1, strDesc)

								strError = ""	' reset so we can proceed to save the db log below
							Else
								fCanContinue = True
							End If
						Else
							LogMsg("ERROR, unrecognized g_eCredentialDescription value found: " & g_eCredentialDescription.ToString, True)
							strDesc = "Unexpected error; unrecognized value set for CredentialDescription"
							strCertAction = "No action taken"
							objError = New CCertSchedulerEvent.CEnableCredentialError("ScheduledCertCheck", -1, strDesc)
						End If
						If (objError IsNot Nothing) Then
							'log event to event log
							If (LogSchedulerEventToVelocity(g_objDb, objError, strLocalError2) = False) Then
								strLocalError2 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError2
								LogError(strLocalError2, True, True)
								'continue
							End If
							objError = Nothing
						End If
						If (fCanContinue = False) Then
							Exit Select
						End If
						' As in the disable branch, Nothing means nothing to enable, and Exit
						' Select goes straight to the save at the end of the loop body.
						If (arrCredData Is Nothing) Then
							LogMsg("No Inactive credentials were found for host user id '" & objCert.m_intHostUserId & "'; no credentials will be enabled", True)
							LogMsg("Executed sql query: " + strQuery, True)
							strCertAction = "Valid certificate found; ActiveCertAction=Enable, but no inactive credential ids were found for this user"
							Exit Select
						End If

						LogMsg("The following Inactive credentials were found for host user id '" & objCert.m_intHostUserId & "': " & strCredentialIds, True)
						LogMsg("Executed sql query: " + strQuery, True)
						Dim sbActionFailed As New System.Text.StringBuilder()
						Dim sbActionOk As New System.Text.StringBuilder()
						Dim objCred As CDb.CCredentialData
						For Each objCred In arrCredData
							' Same per-credential pattern as the disable loop: failures and
							' successes are collected separately and every credential is attempted
							' regardless of earlier failures.
							If (CApi.EnableCredential(g_objDb.m_strSqlServerName, g_objDb.m_strDbName, g_objDb.m_strAppRolePassword, objCert.m_intHostUserId, objCred.m_intId, strError) = False) Then
								LogMsg("ERROR, EnableCredential failed for credential id '" & objCred.m_intId & "' and hostDescription '" & objCred.m_strHostDescription & "' with error: " & strError, True)
								objError = New CCertSchedulerEvent.CEnableCredentialError("ScheduledCertCheck", objCred.m_intId, "EnableCredential failed: " & strError)
								'log event to event log
								If (LogSchedulerEventToVelocity(g_objDb, objError, strLocalError2) = False) Then
									strLocalError2 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError2
									LogError(strLocalError2, True, True)
									'continue
								End If
								objError = Nothing
								strError = ""	' reset so we can proceed to save the db log below
								If (sbActionFailed.ToString() <> "") Then
									sbActionFailed.Append("; ")
								End If
								sbActionFailed.Append("id='" & objCred.m_intId & "',hostDescription='" & objCred.m_strHostDescription & "'")
							Else
								LogMsg("Successfully enabled credential id '" & objCred.m_intId & "' with hostDescription '" & objCred.m_strHostDescription & "' for host user id '" & objCert.m_intHostUserId & "'", True)
								Dim objMsg As New CCertSchedulerEvent.CCredentialEnabled("ScheduledCertCheck", objCred.m_intId, objCert.m_intHostUserId)
								'log event to event log
								If (LogSchedulerEventToVelocity(g_objDb, objMsg, strLocalError2) = False) Then
									strLocalError2 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError2
									LogError(strLocalError2, True, True)
									'continue
								End If
								objMsg = Nothing
								If (sbActionOk.ToString() <> "") Then
									sbActionOk.Append("; ")
								End If
								sbActionOk.Append("id='" & objCred.m_intId & "',hostDescription='" & objCred.m_strHostDescription & "'")
							End If
						Next objCred
						If (sbActionFailed.ToString() <> "") Then
							strDesc = "Valid certificate found; ActiveCertAction=Enable but EnableCredential failed when trying to enable the following credential ids: " & sbActionFailed.ToString()
						End If
						If (sbActionOk.ToString() <> "") Then
							strCertAction = "Valid certificate found; ActiveCertAction=Enable -- the following credential ids were successfuly enabled: " & sbActionOk.ToString()
						End If
					Case Else
						LogMsg("ERROR, unrecognized g_eActiveAction value found: " & g_eActiveAction.ToString, True)
						strDesc = "Unexpected error; unrecognized value set for ActiveCertAction"
						strCertAction = "No action taken"
				End Select
			ElseIf (eCertMsgType = enCertMessageType.mtCertError) Then
				'cert error
				LogMsg("An error occurred while validating this certificate; credentials for the current user will not be enabled or disabled", True)
				strDesc = "A cert error was returned when validating this certificate"
				strCertAction = "No action taken"

				'log event to event log
				Dim objEvent As CCertCheckEvent.CCertCheckErrorEvent
				objEvent = New CCertCheckEvent.CCertCheckErrorEvent("ScheduledCertCheck", "cert error msg: " & strCertMsg)
				Dim strLocalError2 As String = ""
				If (LogCertCheckEventToVelocity(g_objDb, objEvent, strLocalError2) = False) Then
					strLocalError2 = "ERROR, LogCertCheckEventToVelocity failed: " & strLocalError2
					LogError(strLocalError2, True, True)
					'continue
				End If
			Else
				' Any type other than valid, invalid or cert error lands here, mtWarning and
				' mtUNDEFINED included, and only produces a check error event.
				LogMsg("WARNING, unrecognized CertMsgType returned, '" & eCertMsgType.ToString & "', (expecting one of: valid, invalid, error)", True)
				strDesc = "An unrecognized CertMsgType returned, '" & eCertMsgType.ToString & "', (expecting one of: valid, invalid, error)"
				strCertAction = "No action taken"

				'log event to event log
				Dim objEvent As CCertCheckEvent.CCertCheckErrorEvent
				objEvent = New CCertCheckEvent.CCertCheckErrorEvent("ScheduledCertCheck", strDesc)
				Dim strLocalError2 As String = ""
				If (LogCertCheckEventToVelocity(g_objDb, objEvent, strLocalError2) = False) Then
					strLocalError2 = "ERROR, LogCertCheckEventToVelocity failed: " & strLocalError2
					LogError(strLocalError2, True, True)
					'continue
				End If
			End If

			'log this event to Credential_Certificate_Log
			g_objDb.SaveCredentialCertificateLog(objCert.m_intHostUserId, strCertName, strCertMsg, eCertMsgType, strCertAction, strDesc, strDbError)
			If (strDbError <> "") Then
				LogMsg("ERROR; SaveCredentialCertificateLog failed for host user id '" & objCert.m_intHostUserId & "' with error: " & strDbError, True)
				'continue
			End If
		Next objCert

		'log event to event log
		If (LogSchedulerEventToVelocity(g_objDb, New CCertSchedulerEvent.CFinishedCertChecks("ScheduledCertCheck"), strLocalError) = False) Then
			LogError("ERROR; LogSchedulerEventToVelocity failed: " & strLocalError, True, True)
			'continue
		End If

		' Reached after the loop completes or after a shutdown exit, but not after the
		' unrecognized-setting returns inside the loop.
		LogMsg("Finished checking certificates at: " & Now.ToString, True)
		LogMsg("", True)
	End Sub

	Public Shared Sub CheckAllCertificates()

	End Sub

	'----------------------------------------------------------------------------------------
	Public Shared Sub CheckAllUserCredentialCertificates()
		'check all user certificates
		Dim arrData() As CUserCertificateData = Nothing
		' Per-user pass: certificates arrive grouped by host user, each certificate gets its own
		' validation batch and validation event, and the action for a valid result depends on the
		' user's earlier certificates. A valid result enables credentials only when it is the
		' user's last certificate and no earlier certificate was invalid or incomplete. strError
		' is shared across all users and certificates and cleared after handled failures;
		' strLocalError serves only the begin and end scheduler events.
		Dim strLocalError As String = ""
		Dim strError As String = ""

		Log("Checking certificates started: " & Now.ToString, 0)

		'log event to event log
		If (g_VelocityFICAMMode) Then
			If (LogSchedulerEventToVelocity(g_objDb, New CCertSchedulerEvent.CBeginningCertChecks("ScheduledCertCheck"), strLocalError) = False) Then
				LogError("ERROR; LogSchedulerEventToVelocity failed: " & strLocalError, True, True)
				'continue
			End If
		End If
		' objCertHandler is built from the same app role, password, database and server fields as
		' g_objDb and is the object used here for every UpdateVelocityCertStatus and
		' GetVelocityCredentialIdForCert call.
		Dim objCertHandler As New VelocityCertCheck.CDb(g_objDb.m_strAppRole, g_objDb.m_strAppRolePassword, g_objDb.m_strDbName, g_objDb.m_strSqlServerName)

		'GetUserCredentialCertificates depends on MyGlobals.g_eCheckUserCertType to decide which certificates to retrieve
		GetUserCredentialCertificates(arrData)
		' Nothing means the query reported an error or no row held a usable user and certificate.
		' Returning here happens before the batch counters are reset, so the failed-run check at
		' the end does not run and no failed-run event is sent.
		If (arrData Is Nothing) Then
			Log("No certificates found", 0)

			'log event to event log
			If (g_VelocityFICAMMode) Then
				If (LogSchedulerEventToVelocity(g_objDb, New CCertSchedulerEvent.CFinishedCertChecks("ScheduledCertCheck"), strLocalError) = False) Then
					LogError("ERROR; LogSchedulerEventToVelocity failed: " & strLocalError, True, True)
					'continue
				End If
			End If

			LogMsg("", True)
			Exit Sub
		End If
		If (arrData.Length = 1) Then
			Log(arrData.Length & " user with certificates found", 1)
		Else
			Log(arrData.Length & " users with certificates found", 1)
		End If

		' These counters are reset once a pass, so after the loops they hold the counts of every
		' certificate checked.
		g_iBatchFailCount = 0
		g_iBatchValidCount = 0
		g_iBatchInvalidCount = 0

		Dim objUserCert As CUserCertificateData
		Dim lngUserCount As Long = 0
		' Users come in order of their first row in the query result, as built by
		' GetUserCredentialCertificates.
		For Each objUserCert In arrData
			lngUserCount = lngUserCount + 1
			Dim strUserCertNamePlural As String
			' CertCount is at least 1 for every user from GetUserCredentialCertificates, because a
			' user entry is only created together with its first certificate.
			If (objUserCert.CertCount = 1) Then
				strUserCertNamePlural = "1 certificate"
			Else
				strUserCertNamePlural = objUserCert.CertCount & " certificates"
			End If
			' Name and id text used only in the log line below.
			Dim strBasicUserInfo As String = " (firstname='" & objUserCert.m_strFirstName & "',lastname='" & objUserCert.m_strLastName & "',user id=" & objUserCert.m_intHostUserId & ") "
			Log("Checking user #" & lngUserCount & " with " & strUserCertNamePlural & strBasicUserInfo & "at: " & Now.ToString, 0)

			' Checked once per user, after the user is announced and before any of its
			' certificates. Exit For leaves the user loop; no batch is open then, since the
			' previous user's last batch was stopped at the end of its body, and the final event
			' logic still runs on the counts gathered so far.
			If (g_fShutdown) Then
				Log("Exiting early from checking user #" & lngUserCount & "; time to shutdown...", 0)
				Exit For
			End If
			' Per-user tallies that decide what a valid last certificate may do: iInvalidCnt
			' counts invalid results, iInCompleteCnt counts checks that gave no usable outcome.
			' Certificates skipped by the profile gate below count in neither, nor in the batch
			' counters.
			Dim iValidCnt As Integer = 0
			Dim iInvalidCnt As Integer = 0
			Dim iInCompleteCnt As Integer = 0

			For lngCount As Integer = 1 To objUserCert.CertCount
				Log("Checking cert #" & lngCount & " for user #" & lngUserCount & " at: " & Now.ToString, 0)

				' lngCount is 1-based, the array 0-based.
				Dim objCert As CCertificateData = objUserCert.m_arrCertData(lngCount - 1)

				' A validation batch is opened for each certificate, once the batch of the user's
				' previous certificate is stopped. g_iBatchID must be set before
				' CheckUserCredentialCertificate runs, because that call writes its validation
				' event under this batch.
				If (lngCount > 1) Then
					g_objDb.StopValidationLog(g_iBatchID)
				End If
				' The batch is opened under this certificate's profile, and the "Cert Service" and
				' "Server" arguments are the same for every batch of the pass.
				g_iBatchID = g_objDb.StartValidationLog(objCert.m_ProfileID, "Cert Service", "Server")

				Dim strAuthCertTypeValue As String = ""
				Dim strApplication As String = ""
				' strApplication is both the name of the per-profile setting that switches the
				' check on (PAKCertCheck or CAKCertCheck) and the application recorded with each
				' validation event.
				Select Case (objCert.m_eType)
					Case enAuthCertType.ctPIV
						strAuthCertTypeValue = "PIV"
						strApplication = "PAKCertCheck"
					Case enAuthCertType.ctCard
						strAuthCertTypeValue = "CardAuth"
						strApplication = "CAKCertCheck"
					Case Else
						strAuthCertTypeValue = "UNDEFINED"
				End Select

				'check to see if the cert check is enabled for this profile
				If (g_VelocityFICAMMode AndAlso CBool(g_objDb.GetVelocityDBSetting("FRTCValidationOptions", strApplication, objCert.m_ProfileID)) = False) Then
					Dim strHostUserID As String = ""
					' The UUID from GetVelocityUUIDForHostUserID identifies the user in the
					' validation event; strHostUserID is filled by the call and not used further
					' here.
					Dim strUUID As String = g_objDb.GetVelocityUUIDForHostUserID(objCert.m_intHostUserId, strHostUserID)
					' g_iLogID is set here too, so this certificate's event id replaces the
					' previous certificate's before UpdateValidationAction uses it.
					g_iLogID = g_objDb.InsertValidationEvent(g_iBatchID, strApplication, "Ignore", "warning", "Not checked due to profile", strUUID)
					g_objDb.UpdateValidationAction(g_iLogID, "none")
				Else


					Dim objResultMessage As CCheckCertResult = Nothing


					' CheckUserCredentialCertificate writes the validation event under g_iBatchID
					' and sets g_iLogID for every type but an unrecognized one, so the
					' UpdateValidationAction calls below apply to this certificate's event. It
					' leaves objResultMessage Nothing only after catching an exception.
					CheckUserCredentialCertificate(objCert, objResultMessage)
					Dim strCheckCertError As String = ""
					Dim strCertAction2 As String = ""
					Dim strDbError As String = ""

					'checkcert returned no result
					If (objResultMessage Is Nothing) Then

						' A missing result counts as incomplete for the user and as a failure for
						' the batch, so it can block a later valid certificate of this user and
						' can make the pass end with the failed-run event.
						strCheckCertError = "Unexpected error: CheckUserCredentialCertificate returned NULL cert result data"
						Log(strCheckCertError, 1)
						iInCompleteCnt += 1
						g_iBatchFailCount += 1


						Dim strLocalError2 As String = ""
						If (LogCertCheckEventToVelocity(g_objDb, New CCertCheckEvent.CCertCheckErrorEvent("ScheduledCertCheck", strCheckCertError), strLocalError2) = False) Then
							strLocalError2 = "ERROR, LogCertCheckEventToVelocity failed: " & strLocalError2
							LogError(strLocalError2, True, True)
							'continue
						End If

						Dim updatecount As Int32

						' updatecount receives the number of cert records changed for these
						' certificate bytes and this host user, which the success log line prints;
						' a failure is logged and the certificate's handling goes on.
						If (objCertHandler.UpdateVelocityCertStatus(objCert.m_bData, objCert.m_intHostUserId, VelocityCertCheck.CertCheck.enCertStatus.Skipped, VelocityCertCheck.CertCheck.enLastCheckStatus.Incomplete, updatecount, strLocalError2) = False) Then
							strLocalError2 = "ERROR, UpdateVelocityCertStatus failed: " & strLocalError2
							LogError(strLocalError2, True, True)
							'continue
						Else
							Log(updatecount & " cert records updated with cert status '" & VelocityCertCheck.CertCheck.enCertStatus.Skipped.ToString & "' and last check status '" & VelocityCertCheck.CertCheck.enLastCheckStatus.Incomplete.ToString & "'", 1)
						End If


						strCertAction2 = "no action taken"

						'save this event to Credential_Certificate_Log
						g_objDb.SaveCredentialCertificateLog(objCert.m_intHostUserId, "", "", enCertMessageType.mtUNDEFINED, strCertAction2, strCheckCertError, strDbError)
						If (strDbError <> "") Then
							Log("ERROR; SaveCredentialCertificateLog failed for host user id '" & objCert.m_intHostUserId & "' and cert type '" & strAuthCertTypeValue & "' with error: " & strDbError, 1)
							'continue
						End If

					Else
						' Only the error text is tested. Case Is <> "" catches validator call
						' failures and also results of type mtCertError or an unrecognized type,
						' because CheckUserCredentialCertificate fills the error text for those as
						' well; Case Is = "" receives invalid, valid and warning results.
						Select Case (objResultMessage.m_strCheckCertError)

							Case Is <> "" 'error from checkcert

								' For a validator call failure this is the short text naming the
								' user and pointing to the report; the detailed failure text went
								' into the validation event instead.
								strCheckCertError = objResultMessage.m_strCheckCertError
								Log(strCheckCertError, 1)
								iInCompleteCnt = iInCompleteCnt + 1


								g_iBatchFailCount += 1

								Dim strLocalError2 As String = ""
								If (LogCertCheckEventToVelocity(g_objDb, New CCertCheckEvent.CCertCheckErrorEvent("ScheduledCertCheck", strCheckCertError), strLocalError2) = False) Then
									strLocalError2 = "ERROR, LogCertCheckEventToVelocity failed: " & strLocalError2
									LogError(strLocalError2, True, True)
									'continue
								End If

								Dim updatecount As Int32

								' Same cert status pair as the missing-result case: Skipped with
								' last check status Incomplete.
								If (objCertHandler.UpdateVelocityCertStatus(objCert.m_bData, objCert.m_intHostUserId, VelocityCertCheck.CertCheck.enCertStatus.Skipped, VelocityCertCheck.CertCheck.enLastCheckStatus.Incomplete, updatecount, strLocalError2) = False) Then
									strLocalError2 = "ERROR, UpdateVelocityCertStatus failed: " & strLocalError2
									LogError(strLocalError2, True, True)
									'continue
								Else
									Log(updatecount & " cert records updated with cert status '" & VelocityCertCheck.CertCheck.enCertStatus.Skipped.ToString & "' and last check status '" & VelocityCertCheck.CertCheck.enLastCheckStatus.Incomplete.ToString & "'", 1)
								End If
								strCertAction2 = "no action taken"

								With objResultMessage
									'save this event to Credential_Certificate_Log
									g_objDb.SaveCredentialCertificateLog(objCert.m_intHostUserId, .m_strCertName, .m_strCertMsg, enCertMessageType.mtUNDEFINED, strCertAction2, strCheckCertError, strDbError)
									If (strDbError <> "") Then
										Log("ERROR; SaveCredentialCertificateLog failed for host user id '" & objCert.m_intHostUserId & "' and cert type '" & strAuthCertTypeValue & "' with error: " & strDbError, 1)
										'continue
									End If


								End With

								' In FICAM mode a failed check triggers g_eFailedAction, which is
								' configured separately from g_eInactiveAction; caDoNothing does
								' nothing at all, not even an UpdateValidationAction call.
								If (g_VelocityFICAMMode) Then

									Log("g_eFailedAction1=" & CType(g_eFailedAction, Integer), 1)

									Select Case (g_eFailedAction)
										Case enInactiveCertAction.caDoNothing


										' caDisable reruns the active-credential lookup and
										' per-credential disable loop also used for invalid
										' certificates; its texts still refer to
										' InactiveCertAction.
										Case enInactiveCertAction.caDisable

											Dim arrCredData() As CDb.CCredentialData = Nothing
											Dim strCredentialIds As String = ""
											Dim strQuery As String = ""
											Dim objError As CCertSchedulerEvent.CDisableCredentialError = Nothing
											Dim fCanContinue As Boolean = False
											If (g_eCredentialDescription = enCredentialDescription.cdAll) Then
												If (g_objDb.GetAllActiveCredentials(objCert.m_intHostUserId, g_strIgnoreCredentialDescription, arrCredData, strCredentialIds, strQuery, strError) = False) Then
													Log("ERROR; GetAllActiveCredentials failed with error: " & strError, 1)
													strCertAction2 = "Invalid certificate found; InactiveCertAction=Disable, but GetAllActiveCredentials failed.  No action taken"
													strCheckCertError = "GetAllActiveCredentials failed with error: " & strError
													objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", -1, strCheckCertError)

													strError = ""	' reset so we can proceed to save the db log below
												Else
													fCanContinue = True
												End If
											ElseIf (g_eCredentialDescription = enCredentialDescription.cdPiv) Then
												If (g_objDb.GetActivePIVCredentials(objCert.m_intHostUserId, g_strIgnoreCredentialDescription, arrCredData, strCredentialIds, strQuery, strError) = False) Then
													Log("ERROR; GetActivePIVCredentials failed with error: " & strError, 1)
													strCertAction2 = "Invalid certificate found; InactiveCertAction=Disable, but GetActivePIVCredentials failed.  No action taken"
													strCheckCertError = "GetActivePIVCredentials failed with error: " & strError
													objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", -1, strCheckCertError)

													strError = ""	' reset so we can proceed to save the db log below
												Else
													fCanContinue = True
												End If
											Else
												Log("ERROR, unrecognized g_eCredentialDescription value found: " & g_eCredentialDescription.ToString, 1)
												strCheckCertError = "Unexpected error; unrecognized value set for CredentialDescription"
												strCertAction2 = "No action taken"
												objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", -1, strCheckCertError)
											End If
											If (objError IsNot Nothing) Then
												'log event to event log
												If (LogSchedulerEventToVelocity(g_objDb, objError, strLocalError2) = False) Then
													strLocalError2 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError2
													LogError(strLocalError2, True, True)
													'continue
												End If
												objError = Nothing
											End If
											' Unlike the Exit Select form in
											' OLD_CheckCredentialCertificates, a failed lookup
											' here just skips the credential loop and falls
											' through to the validation action update.
											If (fCanContinue = True) Then
												If (arrCredData Is Nothing) Then
													Log("No active credentials were found for host user id '" & objCert.m_intHostUserId & "'; no credentials will be disabled", 1)
													strCertAction2 = "Invalid certificate found; InactiveCertAction=Disable, but no active credential ids were found for this user"
												Else
													Log("The following active credentials were found for host user id '" & objCert.m_intHostUserId & "': " & strCredentialIds, 1)
													Dim sbActionFailed As New System.Text.StringBuilder()
													Dim sbActionOk As New System.Text.StringBuilder()
													Dim objCred As CDb.CCredentialData
													For Each objCred In arrCredData
														' Every active credential found is attempted;
														' failures and successes are collected in separate
														' builders joined with "; ".
														If (CApi.DisableCredential(g_objDb.m_strSqlServerName, g_objDb.m_strDbName, g_objDb.m_strAppRolePassword, objCert.m_intHostUserId, objCred.m_intId, strError) = False) Then
															Log("ERROR, DisableCredential failed for credential id '" & objCred.m_intId & "' and hostDescription '" & objCred.m_strHostDescription & "' with error: " & strError, 1)
															objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", objCred.m_intId, "DisableCredential failed: " & strError)
															'log event to event log
															If (LogSchedulerEventToVelocity(g_objDb, objError, strLocalError2) = False) Then
																strLocalError2 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError2
																LogError(strLocalError2, True, True)
																'continue
															End If
															objError = Nothing
															strError = ""	' reset so we can proceed to save the db log below
															If (sbActionFailed.ToString() <> "") Then
																sbActionFailed.Append("; ")
															End If
															sbActionFailed.Append("id='" & objCred.m_intId & "',hostDescription='" & objCred.m_strHostDescription & "'")
														Else

															Log("Successfully disabled credential id '" & objCred.m_intId & "' with hostDescription '" & objCred.m_strHostDescription & "' for host user id '" & objCert.m_intHostUserId & "'", 1)
															Dim objMsg As New CCertSchedulerEvent.CCredentialDisabled("ScheduledCertCheck", objCred.m_intId, objCert.m_intHostUserId)
															'log event to event log
															If (LogSchedulerEventToVelocity(g_objDb, objMsg, strLocalError2) = False) Then
																strLocalError2 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError2
																LogError(strLocalError2, True, True)
																'continue
															End If
															objMsg = Nothing
															If (sbActionOk.ToString() <> "") Then
																sbActionOk.Append("; ")
															End If
															sbActionOk.Append("id='" & objCred.m_intId & "',hostDescription='" & objCred.m_strHostDescription & "'")

														End If
													Next objCred
													If (sbActionFailed.ToString() <> "") Then
														strCheckCertError = "Invalid certificate found; InactiveCertAction=Disable but DisableCredential failed when trying to disable the following credential ids: " & sbActionFailed.ToString()
													End If
													If (sbActionOk.ToString() <> "") Then
														strCertAction2 = "Invalid certificate found; InactiveCertAction=Disable -- the following credential ids were successfully disabled: " & sbActionOk.ToString()
													End If
												End If
											End If

											' UpdateValidationAction and UpdateFICAMState run
											' whether or not any credential was found or disabled;
											' an exception from either is caught and logged and
											' the pass continues.
											If (g_VelocityFICAMMode) Then

												Try
													g_objDb.UpdateValidationAction(g_iLogID, "disable")
													g_objDb.UpdateFICAMState(objCert.m_intHostUserId, "disabled")
												Catch ex As Exception
													strLocalError2 = "Could not update Validation Action: " & ex.Message
													LogError(strLocalError2, True, True)
												End Try


											End If

										' caRevoke acts only on the credential tied to this
										' certificate: GetVelocityCredentialIdForCert looks it up
										' from the certificate bytes,
										' g_strIgnoreCredentialDescription and the numeric
										' g_eCredentialDescription, and UpdateRevokeCredential is
										' called with True. The unsuspend path further down calls
										' it with False. The action and state written here are
										' "suspend" and "suspended".
										Case enInactiveCertAction.caRevoke

											Log("Suspend credential", 1)

											Dim iCredID As Integer

											If (objCertHandler.GetVelocityCredentialIdForCert(objCert.m_bData, g_strIgnoreCredentialDescription, Convert.ToInt32(g_eCredentialDescription), iCredID, strLocalError2) = True) Then

												' A successful lookup can still return 0 or less,
												' which is logged as no matching credential and
												' changes nothing.
												If (iCredID > 0) Then
													LogMsg("debug: GetVelocityCredentialIdForCert1 returned iCredID = " & iCredID, True)
													If (CApi.UpdateRevokeCredential(g_objDb.m_strSqlServerName, g_objDb.m_strDbName, g_objDb.m_strAppRolePassword, objCert.m_intHostUserId, iCredID, True, strError) = False) Then
														strLocalError2 = "Error revoking credential for CredentialID(" & iCredID & ") " & strError
														LogError(strLocalError2, True, True)
													End If
												Else
													strLocalError2 = "Could not match a credential for cert. " & strLocalError2
													LogError(strLocalError2, True, True)
												End If

											Else
												strLocalError2 = "Could not find credential for cert. " & strLocalError2
												LogError(strLocalError2, True, True)
											End If

											' Written even when no credential was found or the
											' revoke call failed.
											Try

												g_objDb.UpdateValidationAction(g_iLogID, "suspend")
												g_objDb.UpdateFICAMState(objCert.m_intHostUserId, "suspended")

												' Logs the state loaded before the pass and
												' eSuspended as integers by the enum's default
												' numbering; the comparison below only writes a log
												' line and sends no event on this path.
												LogMsg("before ficamstate (1:disabled 2:suspended 3:revoked 4:valid 5:invalid) = " & CType(objCert.m_eficamstate, Integer), True)
												LogMsg("after ficamstate (1:disabled 2:suspended 3:revoked 4:valid 5:invalid) = " & enFICAMState.eSuspended, True)

												If (objCert.m_eficamstate <> enFICAMState.eSuspended) Then
													LogMsg("ficamstate changed", True)
												Else
													LogMsg("ficamstate didn't change", True)
												End If
											Catch ex As Exception
												strLocalError2 = "Could not update Validation Action: " & ex.Message
												LogError(strLocalError2, True, True)
											End Try

										Case Else

									End Select

								End If

							Case Is = "" 'no error from checkcert.

								' Reached only with empty error text, so the type here is invalid,
								' valid or warning for results from
								' CheckUserCredentialCertificate.
								LogMsg("debug: We got data back for the current certificate;", True, False)

								Dim objDb2 As New CDb("", "", "", "", "")

								Dim strHostUserId As String = ""
								Dim objResult As CCheckCertResult = objResultMessage
								' strCertname holds what GetVelocityUUIDForHostUserID returns
								' through objDb2, not the validator's certificate name; that name
								' stays in objResult.m_strCertName, which is what the certificate
								' log saves.
								Dim strCertname As String = objDb2.GetVelocityUUIDForHostUserID(objCert.m_intHostUserId, strHostUserId)
								Log("CheckCert returned data for host user id '" & objCert.m_intHostUserId & "' and cert type '" & strAuthCertTypeValue & "' is: CertName=" & strCertname & ", CertMsgType=" & GetCertMsgTypeString(objResult.m_eCertMsgType) & ", CertMsg=" & objResult.m_strCertMsg, 1)

								If (objResult.m_eCertMsgType = enCertMessageType.mtInvalidCert) Then
									iInvalidCnt = iInvalidCnt + 1
									' Counted before any action so a later valid certificate of
									' this user sees it in iInvalidCnt.
									g_iBatchInvalidCount += 1

									Dim objEvent As Object

									' objEvent is built now but sent later only by some actions:
									' caDisable in FICAM mode when the loaded state was not
									' eDisabled, and caRevoke when it was not eRevoked;
									' caDoNothing never sends it. In FICAM mode it carries the
									' user's UUID, otherwise the validator's certificate name.
									If (g_VelocityFICAMMode) Then
										objEvent = New CCertCheckEvent.CInvalidCertEvent("ScheduledCertCheck", strAuthCertTypeValue, "UUID=" & strCertname)
									Else
										objEvent = New CCertCheckEvent.CInvalidCertEvent("ScheduledCertCheck", strAuthCertTypeValue, objResult.m_strCertName)
									End If

									Dim updatecount As Int32
									Dim strLocalError3 As String = ""


									' An invalid result stores cert status Revoked together with
									' last check status Valid for this certificate's records.
									If (objCertHandler.UpdateVelocityCertStatus(objCert.m_bData, objCert.m_intHostUserId, VelocityCertCheck.CertCheck.enCertStatus.Revoked, VelocityCertCheck.CertCheck.enLastCheckStatus.Valid, updatecount, strLocalError3) = False) Then
										strLocalError3 = "ERROR, UpdateVelocityCertStatus failed: " & strLocalError3
										LogError(strLocalError3, True, True)
										'continue
									Else
										Log(updatecount & " cert records updated with cert status '" & VelocityCertCheck.CertCheck.enCertStatus.Revoked.ToString & "' and last check status '" & VelocityCertCheck.CertCheck.enLastCheckStatus.Valid.ToString & "'", 1)
									End If


									' g_eInactiveAction runs for each invalid certificate, not
									' only the last one, and does not stop the loop over the
									' user's remaining certificates.
									Select Case (g_eInactiveAction)
										Case enInactiveCertAction.caDoNothing
											Log("Invalid certificate found; no action will be taken", 1)
											strCertAction2 = "Invalid certificate found; InactiveCertAction=DoNothing, so no action will be taken"

											If (g_VelocityFICAMMode) Then

												Try

													' Records that the check led to no action, on the
													' event whose id CheckUserCredentialCertificate put
													' in g_iLogID.
													g_objDb.UpdateValidationAction(g_iLogID, "none")

												Catch ex As Exception
													strLocalError3 = "Could not update Validation Action: " & ex.Message
													LogError(strLocalError3, True, True)
												End Try
											End If


										' Same lookup and disable loop as the failed-check path;
										' lookup errors go into strCheckCertError and are saved
										' with this certificate's log row below.
										Case enInactiveCertAction.caDisable
											Dim arrCredData() As CDb.CCredentialData = Nothing
											Dim strCredentialIds As String = ""
											Dim strQuery As String = ""
											Dim objError As CCertSchedulerEvent.CDisableCredentialError = Nothing
											Dim fCanContinue As Boolean = False
											If (g_eCredentialDescription = enCredentialDescription.cdAll) Then
												If (g_objDb.GetAllActiveCredentials(objCert.m_intHostUserId, g_strIgnoreCredentialDescription, arrCredData, strCredentialIds, strQuery, strError) = False) Then
													Log("ERROR; GetAllActiveCredentials failed with error: " & strError, 1)
													strCertAction2 = "Invalid certificate found; InactiveCertAction=Disable, but GetAllActiveCredentials failed.  No action taken"
													strCheckCertError = "GetAllActiveCredentials failed with error: " & strError
													objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", -1, strCheckCertError)

													strError = ""	' reset so we can proceed to save the db log below
												Else
													fCanContinue = True
												End If
											ElseIf (g_eCredentialDescription = enCredentialDescription.cdPiv) Then
												If (g_objDb.GetActivePIVCredentials(objCert.m_intHostUserId, g_strIgnoreCredentialDescription, arrCredData, strCredentialIds, strQuery, strError) = False) Then
													Log("ERROR; GetActivePIVCredentials failed with error: " & strError, 1)
													strCertAction2 = "Invalid certificate found; InactiveCertAction=Disable, but GetActivePIVCredentials failed.  No action taken"
													strCheckCertError = "GetActivePIVCredentials failed with error: " & strError
													objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", -1, strCheckCertError)

													strError = ""	' reset so we can proceed to save the db log below
												Else
													fCanContinue = True
												End If
											Else
												Log("ERROR, unrecognized g_eCredentialDescription value found: " & g_eCredentialDescription.ToString, 1)
												strCheckCertError = "Unexpected error; unrecognized value set for CredentialDescription"
												strCertAction2 = "No action taken"
												objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", -1, strCheckCertError)
											End If
											If (objError IsNot Nothing) Then
												'log event to event log
												If (LogSchedulerEventToVelocity(g_objDb, objError, strLocalError3) = False) Then
													strLocalError3 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError3
													LogError(strLocalError3, True, True)
													'continue
												End If
												objError = Nothing
											End If
											If (fCanContinue = True) Then
												If (arrCredData Is Nothing) Then
													Log("No active credentials were found for host user id '" & objCert.m_intHostUserId & "'; no credentials will be disabled", 1)
													strCertAction2 = "Invalid certificate found; InactiveCertAction=Disable, but no active credential ids were found for this user"
												Else
													Log("The following active credentials were found for host user id '" & objCert.m_intHostUserId & "': " & strCredentialIds, 1)
													Dim sbActionFailed As New System.Text.StringBuilder()
													Dim sbActionOk As New System.Text.StringBuilder()
													Dim objCred As CDb.CCredentialData
													For Each objCred In arrCredData
														If (CApi.DisableCredential(g_objDb.m_strSqlServerName, g_objDb.m_strDbName, g_objDb.m_strAppRolePassword, objCert.m_intHostUserId, objCred.m_intId, strError) = False) Then
															Log("ERROR, DisableCredential failed for credential id '" & objCred.m_intId & "' and hostDescription '" & objCred.m_strHostDescription & "' with error: " & strError, 1)
															objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", objCred.m_intId, "DisableCredential failed: " & strError)
															'log event to event log
															If (LogSchedulerEventToVelocity(g_objDb, objError, strLocalError3) = False) Then
																strLocalError3 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError3
																LogError(strLocalError3, True, True)
																'continue
															End If
															objError = Nothing
															strError = ""	' reset so we can proceed to save the db log below
															If (sbActionFailed.ToString() <> "") Then
																sbActionFailed.Append("; ")
															End If
															sbActionFailed.Append("id='" & objCred.m_intId & "',hostDescription='" & objCred.m_strHostDescription & "'")
														Else
															Log("Successfully disabled credential id '" & objCred.m_intId & "' with hostDescription '" & objCred.m_strHostDescription & "' for host user id '" & objCert.m_intHostUserId & "'", 1)
															Dim objMsg As New CCertSchedulerEvent.CCredentialDisabled("ScheduledCertCheck", objCred.m_intId, objCert.m_intHostUserId)
															'log event to event log
															If (LogSchedulerEventToVelocity(g_objDb, objMsg, strLocalError3) = False) Then
																strLocalError3 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError3
																LogError(strLocalError3, True, True)
																'continue
															End If
															objMsg = Nothing
															If (sbActionOk.ToString() <> "") Then
																sbActionOk.Append("; ")
															End If
															sbActionOk.Append("id='" & objCred.m_intId & "',hostDescription='" & objCred.m_strHostDescription & "'")
														End If
													Next objCred
													If (sbActionFailed.ToString() <> "") Then
														strCheckCertError = "Invalid certificate found; InactiveCertAction=Disable but DisableCredential failed when trying to disable the following credential ids: " & sbActionFailed.ToString()
													End If
													If (sbActionOk.ToString() <> "") Then
														strCertAction2 = "Invalid certificate found; InactiveCertAction=Disable -- the following credential ids were successfully disabled: " & sbActionOk.ToString()
													End If
												End If
											End If
											' In FICAM mode the action and state are written
											' whatever the number of credentials disabled, and the
											' invalid-certificate event is then sent only if the
											' loaded state was not eDisabled. Example: a user
											' loaded as "valid" becomes eValid, which differs from
											' eDisabled, so the event is sent; a user loaded as
											' "disabled" gets no event.
											If (g_VelocityFICAMMode) Then
												Try
													g_objDb.UpdateValidationAction(g_iLogID, "disable")
													g_objDb.UpdateFICAMState(objCert.m_intHostUserId, "disabled")

													LogMsg("before ficamstate (1:disabled 2:suspended 3:revoked 4:valid 5:invalid) = " & CType(objCert.m_eficamstate, Integer), True, False)
													LogMsg("after ficamstate (1:disabled 2:suspended 3:revoked 4:valid 5:invalid) = " & enFICAMState.eDisabled, True)


													If (objCert.m_eficamstate <> enFICAMState.eDisabled) Then
														LogMsg("ficamstate changed, send InvalidCert event/alarm", True)
														If (LogCertCheckEventToVelocity(g_objDb, objEvent, strLocalError3) = False) Then

															strLocalError3 = "ERROR, LogCertCheckEventToVelocity failed: " & strLocalError3
															LogError(strLocalError3, True, True)
														End If

													End If

												Catch ex As Exception
													strLocalError3 = "Could not update Validation Action: " & ex.Message
													LogError(strLocalError3, True, True)
												End Try
											End If

										' Same single-credential lookup and
										' UpdateRevokeCredential(True) as in the failed-check
										' path, but the action and state written are "revoke" and
										' "revoked", and the event check below runs without any
										' FICAM-mode test.
										Case enInactiveCertAction.caRevoke

											Log("Revoking Cert", 1)

											Dim iCredID2 As Integer

											If (objCertHandler.GetVelocityCredentialIdForCert(objCert.m_bData, g_strIgnoreCredentialDescription, Convert.ToInt32(g_eCredentialDescription), iCredID2, strLocalError3) = True) Then

												If (iCredID2 > 0) Then
													LogMsg("debug: GetVelocityCredentialIdForCert2 returned iCredID = " & iCredID2, True)
													If (CApi.UpdateRevokeCredential(g_objDb.m_strSqlServerName, g_objDb.m_strDbName, g_objDb.m_strAppRolePassword, objCert.m_intHostUserId, iCredID2, True, strError) = False) Then
														strLocalError3 = "Error revoking credential for CredentialID(" & iCredID2 & ") " & strError
														LogError(strLocalError3, True, True)
													End If
												Else
													strLocalError3 = "Could not match a credential for cert. " & strLocalError3
													LogError(strLocalError3, True, True)
												End If

											Else
												strLocalError3 = "Could not find credential for cert. " & strLocalError3
												LogError(strLocalError3, True, True)
											End If

											Try
												g_objDb.UpdateValidationAction(g_iLogID, "revoke")
												g_objDb.UpdateFICAMState(objCert.m_intHostUserId, "revoked")

												' The comparison uses the state loaded before the
												' pass; the UpdateFICAMState call just above does
												' not change objCert.m_eficamstate.
												If (objCert.m_eficamstate <> enFICAMState.eRevoked) Then

													If (LogCertCheckEventToVelocity(g_objDb, objEvent, strLocalError3) = False) Then
														strLocalError3 = "ERROR, LogCertCheckEventToVelocity failed: " & strLocalError3
														LogError(strLocalError3, True, True)
													End If
												End If
											Catch ex As Exception
												strLocalError3 = "Could not update Validation Action: " & ex.Message
												LogError(strLocalError3, True, True)
											End Try


										' An unknown action leaves credentials unchanged and puts
										' its error text into the saved log row.
										Case Else
											Log("ERROR, unrecognized g_eInactiveAction value found: " & g_eInactiveAction.ToString, 1)
											strCheckCertError = "Unexpected error; unrecognized value set for InactiveCertAction"
											strCertAction2 = "No action taken"
									End Select

									'save this event to Credential_Certificate_Log
									g_objDb.SaveCredentialCertificateLog(objCert.m_intHostUserId, objResult.m_strCertName, objResult.m_strCertMsg, objResult.m_eCertMsgType, strCertAction2, strCheckCertError, strDbError)
									If (strDbError <> "") Then
										Log("ERROR; SaveCredentialCertificateLog failed for host user id '" & objCert.m_intHostUserId & "' with error: " & strDbError, 1)
										'continue
									End If

								ElseIf (objResult.m_eCertMsgType = enCertMessageType.mtValidCert Or objResult.m_eCertMsgType = enCertMessageType.mtWarning) Then
									'we need to log an event since the user cert was valid
									iValidCnt = iValidCnt + 1
									g_iBatchValidCount += 1

									Dim objEvent As Object
									Dim strLocalError3 As String = ""

									' In FICAM mode no valid-certificate event is sent; outside it
									' each valid or warning result sends CValidCertEvent before
									' the action decision.
									If (g_VelocityFICAMMode) Then
										Log("In ficam mode, so don't send event to event viewer", 0)

									Else 'log valid cert event when not in FICAM mode.
										Log("Not In ficam mode, so send event to event viewer", 0)
										objEvent = New CCertCheckEvent.CValidCertEvent("ScheduledCertCheck", strAuthCertTypeValue, objResult.m_strCertName)
										If (LogCertCheckEventToVelocity(g_objDb, objEvent, strLocalError3) = False) Then
											strLocalError3 = "ERROR, LogCertCheckEventToVelocity failed: " & strLocalError3
											LogError(strLocalError3, True, True)
										End If
									End If

									Dim updatecount As Int32


									' The cert status is stored as Valid for this certificate even
									' when the checks below decide that no credential action runs.
									If (objCertHandler.UpdateVelocityCertStatus(objCert.m_bData, objCert.m_intHostUserId, VelocityCertCheck.CertCheck.enCertStatus.Valid, VelocityCertCheck.CertCheck.enLastCheckStatus.Valid, updatecount, strLocalError3) = False) Then
										strLocalError3 = "ERROR, UpdateVelocityCertStatus failed: " & strLocalError3
										LogError(strLocalError3, True, True)
										'continue
									Else
										Log(updatecount & " cert records updated with cert status '" & VelocityCertCheck.CertCheck.enCertStatus.Valid.ToString & "' and last check status '" & VelocityCertCheck.CertCheck.enLastCheckStatus.Valid.ToString & "'", 1)
									End If

									' Credential actions for a valid result are deferred to the
									' user's last certificate; an earlier valid certificate only
									' saves a log row and moves on. Example with three
									' certificates: #1 valid continues, #2 invalid runs the
									' inactive action and makes iInvalidCnt 1, #3 valid then stops
									' at the iInvalidCnt test and nothing is enabled.
									If (lngCount < objUserCert.CertCount()) Then

										Log("Valid certificate found; this is cert #" & lngCount & " of " & objUserCert.CertCount() & " for this user", 1)
										strCertAction2 = "Valid certificate found; this is cert #" & lngCount & " of " & objUserCert.CertCount() & " for this user, about to check the next cert..."
										'save this event to Credential_Certificate_Log
										g_objDb.SaveCredentialCertificateLog(objCert.m_intHostUserId, objResult.m_strCertName, objResult.m_strCertMsg, objResult.m_eCertMsgType, strCertAction2, strCheckCertError, strDbError)
										If (strDbError <> "") Then
											Log("ERROR; SaveCredentialCertificateLog failed for host user id '" & objCert.m_intHostUserId & "' with error: " & strDbError, 1)
											'continue
										End If
										Continue For
									End If

									' Only the last certificate gets here, so Exit For ends the
									' user's loop just as reaching Next would, and the batch is
									' stopped after the loop.
									If (iInvalidCnt > 0) Then

										Log("Valid certificate found but " & iInvalidCnt & " previous invalid certs were found for this user.  No action will be taken", 1)
										strCertAction2 = "Valid certificate found but " & iInvalidCnt & " previous invalid certs were found for this user.  No action will be taken"
										'save this event to Credential_Certificate_Log
										g_objDb.SaveCredentialCertificateLog(objCert.m_intHostUserId, objResult.m_strCertName, objResult.m_strCertMsg, objResult.m_eCertMsgType, strCertAction2, strCheckCertError, strDbError)
										If (strDbError <> "") Then
											Log("ERROR; SaveCredentialCertificateLog failed for host user id '" & objCert.m_intHostUserId & "' with error: " & strDbError, 1)
											'continue
										End If
										Exit For
									End If

									' Incomplete checks block enabling in the same way as invalid
									' ones, with their own wording in the saved log row.
									If (iInCompleteCnt > 0) Then
										Log("Valid certificate found but " & iInCompleteCnt & " previous cert errors were found for this user.  No action will be taken", 1)
										strCertAction2 = "Valid certificate found but " & iInCompleteCnt & " previous cert errors were found for this user.  No action will be taken"
										'save this event to Credential_Certificate_Log
										g_objDb.SaveCredentialCertificateLog(objCert.m_intHostUserId, objResult.m_strCertName, objResult.m_strCertMsg, objResult.m_eCertMsgType, strCertAction2, strCheckCertError, strDbError)
										If (strDbError <> "") Then
											Log("ERROR; SaveCredentialCertificateLog failed for host user id '" & objCert.m_intHostUserId & "' with error: " & strDbError, 1)
											'continue
										End If
										Exit For
									End If


									' Reached only by a last valid certificate with no earlier
									' invalid or incomplete result in this user's pass.
									Select Case (g_eActiveAction)
										Case enActiveCertAction.caDoNothing
											Log("Valid certificate found; no action will be taken", 1)
											strCertAction2 = "Valid certificate found; ActiveCertAction=DoNothing, so no action will be taken"
											If (g_VelocityFICAMMode) Then
												Try
													g_objDb.UpdateValidationAction(g_iLogID, "none")
												Catch ex As Exception
													strLocalError3 = "Could not update Validation Action: " & ex.Message
													LogError(strLocalError3, True, True)
												End Try
											End If
										' caEnable looks up inactive credentials, all or PIV only
										' by g_eCredentialDescription, and enables each. In FICAM
										' mode every successful enable also writes action "enable"
										' and state "valid", so with several credentials the same
										' values are written once per credential.
										Case enActiveCertAction.caEnable
											Dim arrCredData() As CDb.CCredentialData = Nothing
											Dim strCredentialIds As String = ""
											Dim strQuery As String = ""
											Dim objError As CCertSchedulerEvent.CEnableCredentialError = Nothing
											Dim fCanContinue As Boolean = False
											If (g_eCredentialDescription = enCredentialDescription.cdAll) Then
												If (g_objDb.GetAllInactiveCredentials(objCert.m_intHostUserId, g_strIgnoreCredentialDescription, arrCredData, strCredentialIds, strQuery, strError) = False) Then
													Log("ERROR, GetAllInactiveCredentials failed with error: " & strError, 1)
													strCertAction2 = "Valid certificate found; ActiveCertAction=Enable, but GetAllInactiveCredentials failed.  No action taken"
													strCheckCertError = "GetAllInactiveCredentials failed with error: " & strError
													objError = New CCertSchedulerEvent.CEnableCredentialError("ScheduledCertCheck", -1, strCheckCertError)

													strError = ""	' reset so we can proceed to save the db log below
												Else
													fCanContinue = True
												End If
											ElseIf (g_eCredentialDescription = enCredentialDescription.cdPiv) Then
												If (g_objDb.GetInactivePIVCredentials(objCert.m_intHostUserId, g_strIgnoreCredentialDescription, arrCredData, strCredentialIds, strQuery, strError) = False) Then
													Log("ERROR, GetInactivePIVCredentials failed with error: " & strError, 1)
													strCertAction2 = "Valid certificate found; ActiveCertAction=Enable, but GetInactivePIVCredentials failed.  No action taken"
													strCheckCertError = "GetInactivePIVCredentials failed with error: " & strError
													objError = New CCertSchedulerEvent.CEnableCredentialError("ScheduledCertCheck", -1, strCheckCertError)

													strError = ""	' reset so we can proceed to save the db log below
												Else
													fCanContinue = True
												End If
											Else
												Log("ERROR, unrecognized g_eCredentialDescription value found: " & g_eCredentialDescription.ToString, 1)
												strCheckCertError = "Unexpected error; unrecognized value set for CredentialDescription"
												strCertAction2 = "No action taken"
												objError = New CCertSchedulerEvent.CEnableCredentialError("ScheduledCertCheck", -1, strCheckCertError)
											End If
											If (objError IsNot Nothing) Then
												'log event to event log
												If (LogSchedulerEventToVelocity(g_objDb, objError, strLocalError3) = False) Then
													strLocalError3 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError3
													LogError(strLocalError3, True, True)
													'continue
												End If
												objError = Nothing
											End If
											If (fCanContinue = True) Then
												If (arrCredData Is Nothing) Then
													Log("No Inactive credentials were found for host user id '" & objCert.m_intHostUserId & "'; no credentials will be enabled", 1)
													strCertAction2 = "Valid certificate found; ActiveCertAction=Enable, but no inactive credential ids were found for this user"
												Else
													Log("The following Inactive credentials were found for host user id '" & objCert.m_intHostUserId & "': " & strCredentialIds, 1)
													Dim sbActionFailed As New System.Text.StringBuilder()
													Dim sbActionOk As New System.Text.StringBuilder()
													Dim objCred As CDb.CCredentialData
													For Each objCred In arrCredData
														If (CApi.EnableCredential(g_objDb.m_strSqlServerName, g_objDb.m_strDbName, g_objDb.m_strAppRolePassword, objCert.m_intHostUserId, objCred.m_intId, strError) = False) Then
															Log("ERROR, EnableCredential failed for credential id '" & objCred.m_intId & "' and hostDescription '" & objCred.m_strHostDescription & "' with error: " & strError, 1)
															objError = New CCertSchedulerEvent.CEnableCredentialError("ScheduledCertCheck", objCred.m_intId, "EnableCredential failed: " & strError)
															'log event to event log
															If (LogSchedulerEventToVelocity(g_objDb, objError, strLocalError3) = False) Then
																strLocalError3 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError3
																LogError(strLocalError3, True, True)
																'continue
															End If
															objError = Nothing
															strError = ""	' reset so we can proceed to save the db log below
															If (sbActionFailed.ToString() <> "") Then
																sbActionFailed.Append("; ")
															End If
															sbActionFailed.Append("id='" & objCred.m_intId & "',hostDescription='" & objCred.m_strHostDescription & "'")
														Else
															Log("Successfully enabled credential id '" & objCred.m_intId & "' with hostDescription '" & objCred.m_strHostDescription & "' for host user id '" & objCert.m_intHostUserId & "'", 1)
															Dim objMsg As New CCertSchedulerEvent.CCredentialEnabled("ScheduledCertCheck", objCred.m_intId, objCert.m_intHostUserId)
															'log event to event log
															If (LogSchedulerEventToVelocity(g_objDb, objMsg, strLocalError3) = False) Then
																strLocalError3 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError3
																LogError(strLocalError3, True, True)
																'continue
															End If
															objMsg = Nothing
															If (sbActionOk.ToString() <> "") Then
																sbActionOk.Append("; ")
															End If
															sbActionOk.Append("id='" & objCred.m_intId & "',hostDescription='" & objCred.m_strHostDescription & "'")
															If (g_VelocityFICAMMode) Then
																Try
																	g_objDb.UpdateValidationAction(g_iLogID, "enable")
																	g_objDb.UpdateFICAMState(objCert.m_intHostUserId, "valid")
																Catch ex As Exception
																	strLocalError3 = "Could not update Validation Action: " & ex.Message
																	LogError(strLocalError3, True, True)
																End Try
															End If
														End If
													Next objCred
													If (sbActionFailed.ToString() <> "") Then
														strCheckCertError = "Valid certificate found; ActiveCertAction=Enable but EnableCredential failed when trying to enable the following credential ids: " & sbActionFailed.ToString()
													End If
													If (sbActionOk.ToString() <> "") Then
														strCertAction2 = "Valid certificate found; ActiveCertAction=Enable -- the following credential ids were successfuly enabled: " & sbActionOk.ToString()
													End If
												End If
											End If


											' In FICAM mode suspended credentials are also
											' handled. This lookup overwrites arrCredData,
											' strCredentialIds and strQuery; if any suspended
											' credential exists, only the credential found for
											' this certificate is unsuspended through
											' UpdateRevokeCredential with False, and only a
											' successful call writes "unsuspend" and "valid".
											If (g_VelocityFICAMMode) Then
												If (g_objDb.GetAllSuspendedCredentials(objCert.m_intHostUserId, g_strIgnoreCredentialDescription, arrCredData, strCredentialIds, strQuery, strError) = False) Then
													Log("ERROR, GetAllSuspendedCredentials failed with error: " & strError, 1)
													strCertAction2 = "Valid certificate found; ActiveCertAction=Enable/Unsuspend, but GetAllSuspendedCredentials failed.  No action taken"
													strCheckCertError = "GetAllInactiveCredentials failed with error: " & strError
													objError = New CCertSchedulerEvent.CEnableCredentialError("ScheduledCertCheck", -1, strCheckCertError)

													strError = ""	' reset so we can proceed to save the db log below
												Else
													fCanContinue = True
												End If

												If (fCanContinue = True) Then
													If (arrCredData Is Nothing) Then
														Log("No suspended credentials were found for host user id '" & objCert.m_intHostUserId & "'; no credentials will be unsuspended", 1)
														strCertAction2 = "Valid certificate found; ActiveCertAction=Enable/Unsuspend, but no suspended credential ids were found for this user"
													Else
														Log("Unsuspend Cert", 1)

														Dim iCredID As Integer

														If (objCertHandler.GetVelocityCredentialIdForCert(objCert.m_bData, g_strIgnoreCredentialDescription, Convert.ToInt32(g_eCredentialDescription), iCredID, strLocalError3) = True) Then

															' As in the revoke paths, a lookup that returns 0 or
															' less is logged as no match and changes nothing.
															If (iCredID > 0) Then
																LogMsg("debug: GetVelocityCredentialIdForCert3 returned iCredID = " & iCredID, True)

																If (CApi.UpdateRevokeCredential(g_objDb.m_strSqlServerName, g_objDb.m_strDbName, g_objDb.m_strAppRolePassword, objCert.m_intHostUserId, iCredID, False, strError) = False) Then
																	strLocalError3 = "Error unsuspending credential for CredentialID(" & iCredID & ") " & strError
																	LogError(strLocalError3, True, True)
																Else
																	Try
																		g_objDb.UpdateValidationAction(g_iLogID, "unsuspend")
																		g_objDb.UpdateFICAMState(objCert.m_intHostUserId, "valid")
																	Catch ex As Exception
																		strLocalError3 = "Could not update Validation Action: " & ex.Message
																		LogError(strLocalError3, True, True)
																	End Try
																End If
															Else
																strLocalError3 = "Could not match a credential for cert. " & strLocalError3
																LogError(strLocalError3, True, True)
															End If

														Else
															strLocalError3 = "Could not find credential for cert. " & strLocalError3
															LogError(strLocalError3, True, True)
														End If


													End If
												End If
											End If

										Case Else
											Log("ERROR, unrecognized g_eActiveAction value found: " & g_eActiveAction.ToString, 1)
											strCheckCertError = "Unexpected error; unrecognized value set for ActiveCertAction"
											strCertAction2 = "No action taken"
									End Select

									'save this event to Credential_Certificate_Log
									g_objDb.SaveCredentialCertificateLog(objCert.m_intHostUserId, objResult.m_strCertName, objResult.m_strCertMsg, objResult.m_eCertMsgType, strCertAction2, strCheckCertError, strDbError)
									If (strDbError <> "") Then
										Log("ERROR; SaveCredentialCertificateLog failed for host user id '" & objCert.m_intHostUserId & "' with error: " & strDbError, 1)
										'continue
									End If
								Else
									' mtCertError in this branch counts as incomplete and failed,
									' stores Skipped with last check status Fail, saves the log
									' row, and in FICAM mode applies g_eFailedAction with the same
									' disable and suspend steps as the error path above.
									If (objResult.m_eCertMsgType = enCertMessageType.mtCertError) Then


										'cert error
										iInCompleteCnt += 1
										g_iBatchFailCount += 1
										Log("An error occurred while validating this certificate; credentials for the current user will not be enabled or disabled", 1)
										strCheckCertError = "A cert error was returned when validating this certificate"
										strCertAction2 = "No action taken"


										'log event to event log
										Dim objEvent As CCertCheckEvent.CCertCheckErrorEvent
										objEvent = New CCertCheckEvent.CCertCheckErrorEvent("ScheduledCertCheck", "cert error msg: " & objResult.m_strCertMsg)
										Dim strLocalError3 As String = ""
										If (LogCertCheckEventToVelocity(g_objDb, objEvent, strLocalError3) = False) Then
											strLocalError3 = "ERROR, LogCertCheckEventToVelocity failed: " & strLocalError3
											LogError(strLocalError3, True, True)
											'continue
										End If


										Dim updatecount As Int32

										If (objCertHandler.UpdateVelocityCertStatus(objCert.m_bData, objCert.m_intHostUserId, VelocityCertCheck.CertCheck.enCertStatus.Skipped, VelocityCertCheck.CertCheck.enLastCheckStatus.Fail, updatecount, strLocalError3) = False) Then
											strLocalError3 = "ERROR, UpdateVelocityCertStatus failed: " & strLocalError3
											LogError(strLocalError3, True, True)
											'continue
										Else
											Log(updatecount & " cert records updated with cert status '" & VelocityCertCheck.CertCheck.enCertStatus.Skipped.ToString & "' and last check status '" & VelocityCertCheck.CertCheck.enLastCheckStatus.Fail.ToString & "'", 1)
										End If
										'save this event to Credential_Certificate_Log
										g_objDb.SaveCredentialCertificateLog(objCert.m_intHostUserId, objResult.m_strCertName, objResult.m_strCertMsg, objResult.m_eCertMsgType, strCertAction2, strCheckCertError, strDbError)
										If (strDbError <> "") Then
											LogMsg("ERROR; SaveCredentialCertificateLog failed for host user id '" & objCert.m_intHostUserId & "' with error: " & strDbError, True)
											'continue
										End If

										If (g_VelocityFICAMMode) Then
											Select Case (g_eFailedAction)
												Case enInactiveCertAction.caDoNothing
												' Same disable flow as the failed-check path, ending
												' in action "disable" and state "disabled" whatever
												' the lookup found.
												Case enInactiveCertAction.caDisable
													Dim arrCredData() As CDb.CCredentialData = Nothing
													Dim strCredentialIds As String = ""
													Dim strQuery As String = ""
													Dim objError As CCertSchedulerEvent.CDisableCredentialError = Nothing
													Dim fCanContinue As Boolean = False
													If (g_eCredentialDescription = enCredentialDescription.cdAll) Then
														If (g_objDb.GetAllActiveCredentials(objCert.m_intHostUserId, g_strIgnoreCredentialDescription, arrCredData, strCredentialIds, strQuery, strError) = False) Then
															Log("ERROR; GetAllActiveCredentials failed with error: " & strError, 1)
															strCertAction2 = "Invalid certificate found; InactiveCertAction=Disable, but GetAllActiveCredentials failed.  No action taken"
															strCheckCertError = "GetAllActiveCredentials failed with error: " & strError
															objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", -1, strCheckCertError)

															strError = ""	' reset so we can proceed to save the db log below
														Else
															fCanContinue = True
														End If
													ElseIf (g_eCredentialDescription = enCredentialDescription.cdPiv) Then
														If (g_objDb.GetActivePIVCredentials(objCert.m_intHostUserId, g_strIgnoreCredentialDescription, arrCredData, strCredentialIds, strQuery, strError) = False) Then
															Log("ERROR; GetActivePIVCredentials failed with error: " & strError, 1)
															strCertAction2 = "Invalid certificate found; InactiveCertAction=Disable, but GetActivePIVCredentials failed.  No action taken"
															strCheckCertError = "GetActivePIVCredentials failed with error: " & strError
															objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", -1, strCheckCertError)

															strError = ""	' reset so we can proceed to save the db log below
														Else
															fCanContinue = True
														End If
													Else
														Log("ERROR, unrecognized g_eCredentialDescription value found: " & g_eCredentialDescription.ToString, 1)
														strCheckCertError = "Unexpected error; unrecognized value set for CredentialDescription"
														strCertAction2 = "No action taken"
														objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", -1, strCheckCertError)
													End If
													If (objError IsNot Nothing) Then
														'log event to event log
														If (LogSchedulerEventToVelocity(g_objDb, objError, strLocalError3) = False) Then
															strLocalError3 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError3
															LogError(strLocalError3, True, True)
															'continue
														End If
														objError = Nothing
													End If
													If (fCanContinue = True) Then

														If (arrCredData Is Nothing) Then
															Log("No active credentials were found for host user id '" & objCert.m_intHostUserId & "'; no credentials will be disabled", 1)
															strCertAction2 = "Invalid certificate found; InactiveCertAction=Disable, but no active credential ids were found for this user"
														Else
															Log("The following active credentials were found for host user id '" & objCert.m_intHostUserId & "': " & strCredentialIds, 1)
															Dim sbActionFailed As New System.Text.StringBuilder()
															Dim sbActionOk As New System.Text.StringBuilder()
															Dim objCred As CDb.CCredentialData
															For Each objCred In arrCredData
																If (CApi.DisableCredential(g_objDb.m_strSqlServerName, g_objDb.m_strDbName, g_objDb.m_strAppRolePassword, objCert.m_intHostUserId, objCred.m_intId, strError) = False) Then
																	Log("ERROR, DisableCredential failed for credential id '" & objCred.m_intId & "' and hostDescription '" & objCred.m_strHostDescription & "' with error: " & strError, 1)
																	objError = New CCertSchedulerEvent.CDisableCredentialError("ScheduledCertCheck", objCred.m_intId, "DisableCredential failed: " & strError)
																	'log event to event log
																	If (LogSchedulerEventToVelocity(g_objDb, objError, strLocalError3) = False) Then
																		strLocalError3 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError3
																		LogError(strLocalError3, True, True)
																		'continue
																	End If
																	objError = Nothing
																	strError = ""	' reset so we can proceed to save the db log below
																	If (sbActionFailed.ToString() <> "") Then
																		sbActionFailed.Append("; ")
																	End If
																	sbActionFailed.Append("id='" & objCred.m_intId & "',hostDescription='" & objCred.m_strHostDescription & "'")
																Else
																	Log("Successfully disabled credential id '" & objCred.m_intId & "' with hostDescription '" & objCred.m_strHostDescription & "' for host user id '" & objCert.m_intHostUserId & "'", 1)
																	Dim objMsg As New CCertSchedulerEvent.CCredentialDisabled("ScheduledCertCheck", objCred.m_intId, objCert.m_intHostUserId)
																	'log event to event log
																	If (LogSchedulerEventToVelocity(g_objDb, objMsg, strLocalError3) = False) Then
																		strLocalError3 = "ERROR, LogSchedulerEventToVelocity failed: " & strLocalError3
																		LogError(strLocalError3, True, True)
																		'continue
																	End If
																	objMsg = Nothing
																	If (sbActionOk.ToString() <> "") Then
																		sbActionOk.Append("; ")
																	End If
																	sbActionOk.Append("id='" & objCred.m_intId & "',hostDescription='" & objCred.m_strHostDescription & "'")
																End If
															Next objCred
															If (sbActionFailed.ToString() <> "") Then
																strCheckCertError = "Invalid certificate found; InactiveCertAction=Disable but DisableCredential failed when trying to disable the following credential ids: " & sbActionFailed.ToString()
															End If
															If (sbActionOk.ToString() <> "") Then
																strCertAction2 = "Invalid certificate found; InactiveCertAction=Disable -- the following credential ids were successfully disabled: " & sbActionOk.ToString()
															End If
														End If
													End If
													If (g_VelocityFICAMMode) Then
														Try
															g_objDb.UpdateValidationAction(g_iLogID, "disable")
															g_objDb.UpdateFICAMState(objCert.m_intHostUserId, "disabled")
														Catch ex As Exception
															strLocalError3 = "Could not update Validation Action: " & ex.Message
															LogError(strLocalError3, True, True)
														End Try
													End If
												' Same suspend flow as the failed-check path: one
												' credential looked up from the certificate,
												' UpdateRevokeCredential with True, then "suspend"
												' and "suspended".
												Case enInactiveCertAction.caRevoke
													Log("Suspend credential", 1)
													Dim iCredID As Integer
													If (objCertHandler.GetVelocityCredentialIdForCert(objCert.m_bData, g_strIgnoreCredentialDescription, Convert.ToInt32(g_eCredentialDescription), iCredID, strLocalError3) = True) Then

														If (iCredID > 0) Then
															LogMsg("debug: GetVelocityCredentialIdForCert4 returned iCredID = " & iCredID, True)
															If (CApi.UpdateRevokeCredential(g_objDb.m_strSqlServerName, g_objDb.m_strDbName, g_objDb.m_strAppRolePassword, objCert.m_intHostUserId, iCredID, True, strError) = False) Then
																strLocalError3 = "Error revoking credential for CredentialID(" & iCredID & ") " & strError
																LogError(strLocalError3, True, True)
															End If
														Else
															strLocalError3 = "Could not match a credential for cert. " & strLocalError3
															LogError(strLocalError3, True, True)
														End If

													Else
														strLocalError3 = "Could not find credential for cert. " & strLocalError3
														LogError(strLocalError3, True, True)
													End If

													Try
														g_objDb.UpdateValidationAction(g_iLogID, "suspend")
														g_objDb.UpdateFICAMState(objCert.m_intHostUserId, "suspended")
													Catch ex As Exception
														strLocalError3 = "Could not update Validation Action: " & ex.Message
														LogError(strLocalError3, True, True)
													End Try
											End Select
										End If
									End If

								End If

						End Select
					End If

				End If
			Next
			' Stops the batch of the user's last certificate; batches of earlier certificates were
			' stopped when the next certificate began. Both Exit For statements in the certificate
			' loop land just before this call.
			g_objDb.StopValidationLog(g_iBatchID)
		Next objUserCert

		' The failed-run event is sent when checks failed and none gave a valid or an invalid
		' result. Otherwise the finished event is sent only in FICAM mode.
		If ((g_iBatchFailCount > 0) And (g_iBatchValidCount = 0) And (g_iBatchInvalidCount = 0)) Then

			'log event to event log
			If (LogSchedulerEventToVelocity(g_objDb, New CCertSchedulerEvent.CFinishedCertChecksFailed("ScheduledCertCheck"), strLocalError) = False) Then
				LogError("ERROR; LogSchedulerEventToVelocity failed: " & strLocalError, True, True)
				'continue
			End If

		ElseIf (g_VelocityFICAMMode) Then
			'log event to event log
			If (LogSchedulerEventToVelocity(g_objDb, New CCertSchedulerEvent.CFinishedCertChecks("ScheduledCertCheck"), strLocalError) = False) Then
				LogError("ERROR; LogSchedulerEventToVelocity failed: " & strLocalError, True, True)
				'continue
			End If
		End If

		' Reached after every user or after a shutdown exit; the counters tested above cover only
		' the certificates actually checked.
		Log("Checking certificates stopped: " & Now.ToString, 0)
		LogMsg("", True)
	End Sub

	''' <summary>
	''' Validates one certificate with the configured validator, writes a validation event under
	''' g_iBatchID, stores its id in g_iLogID and returns the outcome through objUserCertResult.
	''' g_iBatchID must already belong to a started batch. Validator call failures and results of
	''' type mtCertError or an unrecognized type come back with non-empty error text; invalid, valid
	''' and warning results come back with empty error text.
	''' </summary>
	Private Shared Sub CheckUserCredentialCertificate(ByVal objData As CCertificateData, ByRef objUserCertResult As CCheckCertResult)
		'validates a certificate and returns the result of the check
		Try

			' Set first so that an exception caught below returns Nothing, which the caller counts
			' as an incomplete check.
			objUserCertResult = Nothing

			Dim strError As String = ""
			' some results that we expect to obtain from certificate validation
			Dim strErrMsg As String = ""
			Dim strCertName As String = ""
			Dim strCertMsg As String = ""
			Dim eCertMsgType As enCertMessageType = enCertMessageType.mtUNDEFINED

			Dim strCheckCertError As String = ""
			Dim strAuthCertTypeValue As String = ""

			Dim strApplication As String = ""
			' Type label for messages and the application name recorded with the validation event;
			' ctUNDEFINED leaves strApplication unset.
			Select Case (objData.m_eType)
				Case enAuthCertType.ctPIV
					strAuthCertTypeValue = "PIV"
					strApplication = "PAKCertCheck"
				Case enAuthCertType.ctCard
					strAuthCertTypeValue = "CardAuth"
					strApplication = "CAKCertCheck"
				Case Else
					strAuthCertTypeValue = "UNDEFINED"
			End Select

			If (g_eCheckCertApi = enCheckCertApi.cmCorestreet) Then
				'check the cert
				If (CheckCertWithCorestreet(GetCertValidatorFile(), objData.m_bData, strCertName, strCertMsg, eCertMsgType, strError) = False) Then
					strCheckCertError = "CheckCertWithCorestreet failed with error: " & strError
				End If
			ElseIf (g_eCheckCertApi = enCheckCertApi.cmEvsator) Then
				'check profile
				Dim localDb As New CDb()
				Select Case (g_eCheckCertType)
					Case enCheckCertType.ctOcsp

' Target of the GoTo in the SCVP case, so these OCSP steps run either directly or as a failover
' after an SCVP failure.
checkOcsp:

						Log("ValidateOCSP input parameters:", 1)

						Log("ProfileID used:" & objData.m_ProfileID, 2)
						Log("certificate=" & getHexString(objData.m_bData), 2)


						Dim policy As String = ""
						Dim eku As String = ""

						' Anything not labeled PIV, CardAuth and UNDEFINED alike, reads the CAK
						' policy and EKU settings.
						If (strAuthCertTypeValue = "PIV") Then
							policy = localDb.GetVelocityDBSetting("FRTCValidationOptions", "PAKPolicy", objData.m_ProfileID)
							eku = localDb.GetVelocityDBSetting("FRTCValidationOptions", "PAKEKU", objData.m_ProfileID)

						Else
							policy = localDb.GetVelocityDBSetting("FRTCValidationOptions", "CAKPolicy", objData.m_ProfileID)
							eku = localDb.GetVelocityDBSetting("FRTCValidationOptions", "CAKEKU", objData.m_ProfileID)
						End If
						Log(strAuthCertTypeValue & " policy=" & policy, 2)
						Log(strAuthCertTypeValue & " eku=" & eku, 2)
						Log("servers=" & String.Join(" | ", g_arrEvsatorOcspUrls), 2)
						Log("timeout=" & g_intEvsatorTimeout, 2)
						' The flags and the two chaining settings are read here only to be logged;
						' they are not passed to CheckCertWithOCSP.
						Log("flags=" & localDb.GetVelocityDBSetting("FRTCValidationOptions", "CPVFlags", objData.m_ProfileID), 2)
						Log("enforceCriticalKeyUsageExtension=True", 2)
						Log("useStrictAkidChaining=" & localDb.GetVelocityDBSetting("FRTCValidationOptions", "UseStrictAKIDSKIDChaining", objData.m_ProfileID), 2)
						Log("useStrictNameChaining=" & localDb.GetVelocityDBSetting("FRTCValidationOptions", "UseStrictNameChaining", objData.m_ProfileID), 2)
						'check the cert
						strError = ""
						If (CEvsaTor.CheckCertWithOCSP(GetCertValidatorFile(), objData.m_bData, g_strEvsatorLicense, g_arrEvsatorOcspUrls, strCertName, strCertMsg, eCertMsgType, strError, g_intEvsatorTimeout, objData.m_ProfileID, policy, eku) = False) Then
							strCheckCertError = "CheckCertWithOCSP failed with error: " & strError
						Else
							' After an SCVP failover, which happens only in FICAM mode,
							' strCheckCertError still holds the SCVP failure; clearing it lets a
							' successful OCSP check count as a result instead of a failure. A
							' direct OCSP check reaches here with it already empty.
							If (g_VelocityFICAMMode = True) Then
								strCheckCertError = ""


							End If
						End If
					Case enCheckCertType.ctScvp
						Log("ValidateSCVP input parameters:", 1)

						Log("ProfileID used: SCVP does not use profiles", 2)
						Log("certificate=" & getHexString(objData.m_bData), 2)
						Log("server=" & g_strEvsatorScvpUrl, 2)
						Log("timeout=" & g_intEvsatorTimeout, 2)
						Log("validationPolicy=NULL", 2)
						'check the cert
						If (CEvsaTor.CheckCertWithSCVP(GetCertValidatorFile(), objData.m_bData, g_strEvsatorLicense, g_strEvsatorScvpUrl, strCertName, strCertMsg, eCertMsgType, strError, g_intEvsatorTimeout) = False) Then
							strCheckCertError = "CheckCertWithSCVP failed with error: " & strError
							' Failover needs both FICAM mode and g_bOCSPFailOver; otherwise the
							' SCVP failure stands. The jump re-enters the OCSP steps, which reuse
							' the same output variables and overwrite them.
							If (g_VelocityFICAMMode = True AndAlso g_bOCSPFailOver = True) Then
								Log("SCVP failed. Trying OCSP.", 1)
								GoTo checkOcsp
							End If
						End If
					' CPV passes only the policy setting with the profile; the flags and chaining
					' settings are just logged, and the timeout is passed although the log line
					' calls it unsupported.
					Case enCheckCertType.ctCPV

						Dim policy As String = ""

						Log("ValidateCPV input parameters:", 1)

						Log("ProfileID used:" & objData.m_ProfileID, 2)
						Log("certificate=" & getHexString(objData.m_bData), 2)
						Log("flags=" & localDb.GetVelocityDBSetting("FRTCValidationOptions", "CPVFlags", objData.m_ProfileID), 2)


						If (strAuthCertTypeValue = "PIV") Then
							policy = localDb.GetVelocityDBSetting("FRTCValidationOptions", "PAKPolicy", objData.m_ProfileID)
						Else
							policy = localDb.GetVelocityDBSetting("FRTCValidationOptions", "CAKPolicy", objData.m_ProfileID)
						End If

						Log(strAuthCertTypeValue & " policy=" & policy, 2)
						Log("timeout=" & g_intEvsatorTimeout & "  not supported at this time", 2)
						Log("enforceCriticalKeyUsageExtension=True", 2)
						Log("useStrictAkidChaining=" & localDb.GetVelocityDBSetting("FRTCValidationOptions", "UseStrictAKIDSKIDChaining", objData.m_ProfileID), 2)
						Log("useStrictNameChaining=" & localDb.GetVelocityDBSetting("FRTCValidationOptions", "UseStrictNameChaining", objData.m_ProfileID), 2)

						If (CEvsaTor.CheckCertWithCPV(GetCertValidatorFile(), objData.m_bData, g_strEvsatorLicense, strCertName, strCertMsg, eCertMsgType, strError, g_intEvsatorTimeout, objData.m_ProfileID, policy) = False) Then
							strCheckCertError = "CheckCertWithCPV failed with error: " & strError
						End If
					Case Else
						' An unrecognized check type, like an unrecognized API below, becomes
						' error text rather than an exception, so the caller records a failed
						' check and moves on.
						strCheckCertError = "Unexpected error: unrecognized CheckCertType value '" & g_eCheckCertType.ToString & "'"

				End Select
			Else
				strCheckCertError = "Unexpected error: unrecognized CheckCertApi value '" & g_eCheckCertApi.ToString & "'"

			End If
			Dim HostUserIdString As String = ""

			Dim warning As String = ""
			Dim UUID As String = ""

			' warning is "Validate" or "Ignore" from the CAKCertCheck setting read for profile 0,
			' and is passed as the same argument of every validation event inserted below.
			warning = IIf(CBool(g_objDb.GetVelocityDBSetting("FRTCValidationOptions ", "CAKCertCheck", 0)), "Validate", "Ignore")

			' UUID and warning are fetched before the branch so each event insert below can use
			' them.
			UUID = g_objDb.GetVelocityUUIDForHostUserID(objData.m_intHostUserId, HostUserIdString)

			' Failure branch: the validation event gets the detailed strCheckCertError with status
			' "fail", while the caller gets strErrMsg, a short text naming the host user and type
			' and pointing to the 'FICAM Card Validation' report.
			If (strCheckCertError <> "") Then

				strErrMsg = "HostUserID=" & objData.m_intHostUserId & " Type=" & strAuthCertTypeValue & ":  See 'FICAM Card Validation' report for more info"

				g_iLogID = g_objDb.InsertValidationEvent(g_iBatchID, strApplication, warning, "fail", strCheckCertError, UUID)

				objUserCertResult = New CCheckCertResult(strCertName, strCertMsg, eCertMsgType, strErrMsg)

			Else 'invalid cert
				' Each recognized type maps to an event status: invalid to "invalid", valid to
				' "valid", warning to "warning" and cert error to "fail"; only the cert error
				' result carries error text back.
				If (eCertMsgType = enCertMessageType.mtInvalidCert) Then

					g_iLogID = g_objDb.InsertValidationEvent(g_iBatchID, strApplication, warning, "invalid", strCertMsg, UUID)
					objUserCertResult = New CCheckCertResult(strCertName, strCertMsg, eCertMsgType, "")
				ElseIf (eCertMsgType = enCertMessageType.mtValidCert) Then
					'valid cert
					g_iLogID = g_objDb.InsertValidationEvent(g_iBatchID, strApplication, warning, "valid", strCertMsg, UUID)
					objUserCertResult = New CCheckCertResult(strCertName, strCertMsg, eCertMsgType, "")
				ElseIf (eCertMsgType = enCertMessageType.mtWarning) Then
					g_iLogID = g_objDb.InsertValidationEvent(g_iBatchID, strApplication, warning, "warning", strCertMsg, UUID)
					objUserCertResult = New CCheckCertResult(strCertName, strCertMsg, eCertMsgType, "")
				ElseIf (eCertMsgType = enCertMessageType.mtCertError) Then
					g_iLogID = g_objDb.InsertValidationEvent(g_iBatchID, strApplication, warning, "fail", strCertMsg, UUID)
					strErrMsg = "A cert error was returned when validating this certificate; CertName=" & strCertName & ", CertMsg=" & strCertMsg
					objUserCertResult = New CCheckCertResult(strCertName, strCertMsg, eCertMsgType, strErrMsg)
				Else
					' An unrecognized type inserts no validation event, so g_iLogID keeps its
					' previous value; the result still carries error text so the caller takes its
					' error path.
					strErrMsg = "An unrecognized CertMsgType returned, '" & eCertMsgType.ToString & "', (expecting one of: valid, invalid, error)"

					objUserCertResult = New CCheckCertResult(strCertName, strCertMsg, eCertMsgType, strErrMsg)
				End If

			End If

		Catch ex1 As Exception
			' The exception is only logged; objUserCertResult stays Nothing because each result is
			' built as the last step of its branch.
			LogMsg("Exception in CheckUserCredentialCertificate:" & ex1.Message & "  -->  " & If(ex1.InnerException Is Nothing, "", ex1.InnerException.ToString()), True)

		End Try


	End Sub

	''' <summary>
	''' Writes one event through CCertCheckEvent.LogEvent using objDb's server name, database name
	''' and app role password. Returns False with a message when objDb is Nothing or LogEvent fails;
	''' every caller logs that message and carries on, so a failed event write never stops a check.
	''' </summary>
	Private Shared Function LogCertCheckEventToVelocity(ByVal objDb As CDb, ByVal objEvent As CCertCheckEvent, ByRef strError As String) As Boolean
		strError = ""
		If (objDb Is Nothing) Then
			strError = "Velocity data not found"
			Return False
		End If

		If (CCertCheckEvent.LogEvent(objEvent, objDb.m_strSqlServerName, objDb.m_strDbName, objDb.m_strAppRolePassword, strError) = False) Then
			strError = "LogEvent failed with error: " & strError
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Text form of an outcome for log lines; mtWarning and mtUNDEFINED both map to an empty
	''' string.
	''' </summary>
	Public Shared Function GetCertMsgTypeString(ByVal eType As enCertMessageType) As String
		Select Case eType
			Case enCertMessageType.mtCertError : Return "error"
			Case enCertMessageType.mtInvalidCert : Return "invalid"
			Case enCertMessageType.mtValidCert : Return "valid"
			Case Else : Return ""
		End Select
	End Function

	''' <summary>
	''' Loads every qualifying certificate as a flat array for OLD_CheckCredentialCertificates,
	''' passing g_eCheckUserCertType to the query. Leaves arrData Nothing when the query reports an
	''' error or no row qualifies.
	''' </summary>
	Private Shared Sub GetCredentialCertificates(ByRef arrData() As CCertificateData)
		arrData = Nothing

		'get certificates from the Credential table
		Dim dataSet As System.Data.DataSet
		Dim strError As String = ""
		dataSet = g_objDb.GetVelocityCredentialCertificates(g_eCheckUserCertType, strError)
		If (strError <> "") Then
			LogError("GetVelocityCredentialCertificates failed: " & strError, True, False)
			Exit Sub
		End If
		Dim ColCertificates As New Collection()
		Dim pColl As System.Data.DataRowCollection = Nothing
		If (MyData.GetRows(dataSet, pColl) = True) Then
			Dim datarow As System.Data.DataRow
			For Each datarow In pColl
				'display values for each column
				Dim strCertType As String = LCase(MyData.GetDBValue(datarow, "CertificateType"))
				Dim eCertType As enAuthCertType = CCert.enAuthCertType.ctUNDEFINED
				Select Case (strCertType)
					Case LCase("PIVAuthenticationCert") : eCertType = CCert.enAuthCertType.ctPIV
					Case LCase("CardAuthCert") : eCertType = CCert.enAuthCertType.ctCard
				End Select
				Dim intHostUserID As Integer
				' Rows whose HostUserId cannot be read as an integer, or that have no AuthCert
				' bytes, are skipped.
				If (MyData.GetIntDBValue(datarow, "HostUserId", intHostUserID)) Then

					Dim bytCertificate() As Byte = MyData.GetBinaryDBValue(datarow, "AuthCert")
					If (bytCertificate IsNot Nothing) Then
						' Profile 0 and the four-argument constructor, so the state stays
						' eUNDEFINED.
						Dim objData As New CCert.CCertificateData(intHostUserID, bytCertificate, eCertType, 0)
						ColCertificates.Add(objData)
					End If
				End If
			Next datarow
		End If
		' The Collection is 1-based and the array 0-based, hence lngIndex - 1: three collected
		' certificates fill arrData(0) to arrData(2) from Item(1) to Item(3).
		If (ColCertificates.Count > 0) Then
			ReDim arrData(ColCertificates.Count - 1)
			Dim lngIndex As Long
			For lngIndex = 1 To ColCertificates.Count
				Dim objData As CCertificateData = CType(ColCertificates.Item(lngIndex), CCertificateData)
				arrData(lngIndex - 1) = objData
			Next lngIndex
		End If
		dataSet = Nothing
		pColl = Nothing
	End Sub

	''' <summary>
	''' Same query pattern as GetCredentialCertificates, but groups the rows by host user and, in
	''' FICAM mode, also reads each row's FICAMState and ValidationProfileID. Leaves arrData Nothing
	''' on a query error or when no row qualifies.
	''' </summary>
	Private Shared Sub GetUserCredentialCertificates(ByRef arrData() As CUserCertificateData)
		arrData = Nothing

		'get certificates from the Credential table
		Dim dataSet As System.Data.DataSet
		Dim strError As String = ""
		dataSet = g_objDb.GetVelocityUserCredentialCertificates(g_eCheckUserCertType, strError)
		If (strError <> "") Then
			LogError("GetVelocityUserCredentialCertificates failed: " & strError, True, False)
			Exit Sub
		End If
		Dim ColCertificates As New Collection()
		Dim pColl As System.Data.DataRowCollection = Nothing

		' hashUser maps a host user id to that user's Collection of certificates, while
		' ColCertificates keeps the users in order of first appearance. Example: rows for users 7,
		' 3 and 7 with certificates A, B and C give user 7 with A and C, then user 3 with B.
		Dim hashUser As New Hashtable()
		If (MyData.GetRows(dataSet, pColl) = True) Then
			Dim datarow As System.Data.DataRow
			For Each datarow In pColl
				'display values for each column
				Dim strCertType As String = LCase(MyData.GetDBValue(datarow, "CertificateType"))
				Dim strFICAMState As String = ""
				Dim eCertType As enAuthCertType = CCert.enAuthCertType.ctUNDEFINED
				Dim eState As enFICAMState
				Select Case (strCertType)
					Case LCase("PIVAuthenticationCert") : eCertType = CCert.enAuthCertType.ctPIV
					' CardAuthenticationCert is accepted here as well as CardAuthCert, both
					' mapping to ctCard.
					Case LCase("CardAuthCert"), LCase("CardAuthenticationCert") : eCertType = CCert.enAuthCertType.ctCard
				End Select

				Dim intHostUserID As Integer

				' The state text is matched case-insensitively. Any other value becomes eUNDEFINED
				' and is logged.
				' Only the FICAM mode query returns FICAMState; outside FICAM mode the state stays eUNDEFINED.
				If (g_VelocityFICAMMode) Then
					strFICAMState = LCase(MyData.GetDBValue(datarow, "FICAMState"))
					Select Case (LCase(strFICAMState))
						Case LCase("disabled") : eState = CCert.enFICAMState.eDisabled
						Case LCase("suspended") : eState = CCert.enFICAMState.eSuspended
						Case LCase("revoked") : eState = CCert.enFICAMState.eRevoked
						Case LCase("invalid") : eState = CCert.enFICAMState.eInvalid
						Case LCase("valid") : eState = CCert.enFICAMState.eValid
						Case Else
							eState = CCert.enFICAMState.eUNDEFINED
							LogError("GetVelocityUserCredentialCertificates: unexpected FICAMState: " & strFICAMState & " for userID: " & intHostUserID.ToString(), True, False)
					End Select
				End If

				' Rows whose HostUserId cannot be read as an integer are skipped, as are rows
				' without certificate bytes below, so a user entry is only created together with
				' its first certificate.
				If (MyData.GetIntDBValue(datarow, "HostUserId", intHostUserID)) Then
					Dim bytCertificate() As Byte = MyData.GetBinaryDBValue(datarow, "AuthCert")
					Dim strFirstName As String = MyData.GetDBValue(datarow, "FirstName")
					Dim strLastName As String = MyData.GetDBValue(datarow, "LastName")
					Dim iProfileID As Long = 0


					If (g_VelocityFICAMMode) Then
						' Converted with CType, so the column must hold a value convertible to
						' Long; outside FICAM mode the profile stays 0.
						iProfileID = CType(MyData.GetDBValue(datarow, "ValidationProfileID"), Long)
					End If

					If (bytCertificate IsNot Nothing) Then
						Dim objCollUserCerts As Collection
						If (hashUser.ContainsKey(intHostUserID) = True) Then
							objCollUserCerts = CType(hashUser.Item(intHostUserID), Collection)
						Else
							Dim objUser As New CUserCertificateData(intHostUserID, strFirstName, strLastName, Nothing)
							ColCertificates.Add(objUser)
							objCollUserCerts = New Collection()
							hashUser.Add(intHostUserID, objCollUserCerts)
						End If
						' eState carries the parsed state into the certificate so later actions
						' can compare against it.
						Dim objCert As New CCert.CCertificateData(intHostUserID, bytCertificate, eCertType, iProfileID, eState)
						objCollUserCerts.Add(objCert)
					End If
				End If
			Next datarow
		End If
		If (ColCertificates.Count > 0) Then
			ReDim arrData(ColCertificates.Count - 1)
			Dim lngIndex As Long
			For lngIndex = 1 To ColCertificates.Count
				Dim objUser As CUserCertificateData = CType(ColCertificates.Item(lngIndex), CUserCertificateData)
				If (hashUser.ContainsKey(objUser.m_intHostUserId) = True) Then
					Dim objCollUserCerts As Collection = CType(hashUser.Item(objUser.m_intHostUserId), Collection)
					' Sized to the user's certificate count and filled from the 1-based Collection
					' into the 0-based array, keeping row order.
					ReDim objUser.m_arrCertData(objCollUserCerts.Count - 1)
					Dim i As Integer
					For i = 1 To objCollUserCerts.Count
						objUser.m_arrCertData(i - 1) = CType(objCollUserCerts.Item(i), CCertificateData)
					Next
				End If
				arrData(lngIndex - 1) = objUser
			Next lngIndex
		End If
		dataSet = Nothing
		pColl = Nothing
	End Sub

	''' <summary>
	''' Validates through a class loaded at run time: the assembly file is loaded, a
	''' CCorestreetValidator instance is obtained, and its CheckCert is called late-bound. Returns
	''' True only when that call succeeds and its description text is valid, invalid or error in any
	''' letter case; any other text, a load failure, an exception or a Nothing certificate returns
	''' False with strError set.
	''' </summary>
	Private Shared Function CheckCertWithCorestreet(ByVal strCertValidatorAssemblyFile As String, ByVal bCert() As Byte, ByRef strCertName As String, ByRef strCertMsg As String, ByRef eCertMsgType As enCertMessageType, ByRef strError As String) As Boolean
		strCertName = ""
		strCertMsg = ""
		' Outputs are reset before any check so an early False return leaves no values from an
		' earlier certificate.
		eCertMsgType = CCert.enCertMessageType.mtUNDEFINED
		strError = ""

		If (bCert Is Nothing) Then
			strError = "cert data is required"
			Return False
		End If

		Dim objAsmBase As System.Reflection.Assembly = Nothing
		' The assembly file is loaded and a new validator created on every call, so each
		' certificate checked through this path repeats both steps.
		If (CAsmFuncs.LoadAssemblyFile(strCertValidatorAssemblyFile, objAsmBase, strError) = False) Then
			strError = "LoadAssemblyFile failed: " & strError
			Return False
		End If
		Dim strClassName As String = "CCorestreetValidator"
		Dim objValidator As Object = Nothing
		If (CAsmFuncs.GetAssemblyClass(objAsmBase, strClassName, objValidator, strError) = False) Then
			strError = "GetAssemblyClass failed: " & strError
			objAsmBase = Nothing
			Return False
		End If

		Dim fRet As Boolean
		Dim strCorestreetErrorDescription As String = ""
		Try
			' fRet only says whether the call worked; the outcome class comes separately in
			' strCorestreetErrorDescription.
			fRet = objValidator.CheckCert(bCert, strCertName, strCertMsg, strCorestreetErrorDescription, strError)
		Catch ex As Exception
			strError = "CheckCert exception: " & ex.Message
			objValidator = Nothing
			objAsmBase = Nothing
			Return False
		End Try
		objValidator = Nothing
		objAsmBase = Nothing

		If (fRet = False) Then
			strError = "CheckCert failed with error: " & strError
			Return False
		Else
			' Lowercased before matching, so "Valid" or "VALID" maps to mtValidCert like "valid".
			strCorestreetErrorDescription = LCase(strCorestreetErrorDescription)
			Select Case (strCorestreetErrorDescription)
				Case "valid"
					eCertMsgType = CCert.enCertMessageType.mtValidCert
				Case "invalid"
					eCertMsgType = CCert.enCertMessageType.mtInvalidCert
				Case "error"
					eCertMsgType = CCert.enCertMessageType.mtCertError
				Case Else
					' An unknown description fails the whole call even though CheckCert succeeded,
					' so callers treat it as a validator failure rather than a result.
					strError = "Unrecognized strCertMsgType value: '" & strCorestreetErrorDescription & "' received from CheckCert function"
					Return False
			End Select
		End If

		Return True
	End Function

End Class
