Imports System.ServiceModel
Imports CertSdk
Imports t = System.Threading
Imports System.Text
Imports System.Xml
Imports System.Configuration
Imports System.Drawing


Partial Friend Class ServiceFunctions


	Private Sub ProcessBraveVanTransaction(ByVal objCollection As Object)

		Try
			Dim sbCurrentThreadInfo As New StringBuilder
			sbCurrentThreadInfo.AppendLine("Processing DalriVex Transaction from event received at: " & Now.ToString)

			' The count is raised before any validation. Each Exit Sub below is therefore paired
			' with a DecrementThreadCount call.
			IncrementThreadCount()

			' Collection items are 1-based and must be added by the caller in this order:
			' transaction data, thread, FASCN UDF array, UUID UDF, database. A slot holding
			' another type makes DirectCast throw, which lands in the Catch.
			Dim clientCollection As Collection = DirectCast(objCollection, Collection)
			Dim dalrivexTransaction As CEnroller.CDalrivexTransactionData = DirectCast(clientCollection.Item(1), CEnroller.CDalrivexTransactionData)
			Dim thread As System.Threading.Thread = DirectCast(clientCollection(2), System.Threading.Thread)
			Dim fascnUdfs As CConfig.CFascnUDF() = DirectCast(clientCollection(3), CConfig.CFascnUDF())
			Dim uuidUdf As CConfig.CUuidUDF = DirectCast(clientCollection(4), CConfig.CUuidUDF)
			Dim dbVelocity As EnrollmentDatabase = DirectCast(clientCollection(5), EnrollmentDatabase)
			' This drops the parameter's reference to the collection. The locals above keep
			' everything needed.
			objCollection = Nothing

			Dim strDalrivexIP As String = ""
			Dim intDalrivexPort As Integer
			Dim strClientConnectionInfo As String = ""
			Dim strEventError As String = ""

			Dim xmlDalrivexTransactionDataDoc As XmlDocument
			Dim xmlPacsRootNode As XmlNode
			Dim fIsAccessGrant As Boolean
			Dim objPrintedInfo As CPrintedInfo
			Dim imgPhoto As Bitmap
			Dim strFirstName As String
			Dim strLastName As String
			Dim strReaderIP As String
			Dim strUdfValueWithFascnInfo As String 'this holds the udf value for one or all udf fields depending on whether this is a PIV-I card or not
			Dim bPivCertificate As Byte()
			Dim bCardCertificate As Byte()
			Dim fPivCertIsValid As Boolean
			Dim fCardCertIsValid As Boolean
			Dim fIsPivIAuthCard As Boolean
			Dim strAccessTypeText As String
			Dim fUserAlreadyRegistered As Boolean
			Dim intHostUserId As Integer
			Dim strPersonalId As String

			'Verify that we have a valid instance of CDalrivexTransactionData
			If dalrivexTransaction Is Nothing Then
				strEventError = "CDalrivexTransactionData instance is NULL"
				' strClientConnectionInfo is still empty at this point, because the IP and port
				' are read from dalrivexTransaction further down.
				WriteThreadError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, dbVelocity)
				sbCurrentThreadInfo = Nothing
				' The IP and name arguments are empty because neither is known before the
				' transaction data is read.
				RaiseEvent DalrivexUserRegistrationFailed("", "", strEventError)
				DecrementThreadCount()
				Exit Sub
			End If

			'Verify that we have a valid instance of CDb for both clients
			If dbVelocity Is Nothing Then
				strEventError = "CDb instance is NULL"
				WriteThreadError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, dbVelocity)
				sbCurrentThreadInfo = Nothing
				RaiseEvent DalrivexUserRegistrationFailed("", "", strEventError)
				DecrementThreadCount()
				Exit Sub
			End If

			strDalrivexIP = dalrivexTransaction.m_strDalrivexIP
			intDalrivexPort = dalrivexTransaction.m_intDalrivexPort
			strClientConnectionInfo = "(client IP=" & strDalrivexIP & ", port=" & intDalrivexPort & ")"
			sbCurrentThreadInfo.AppendLine("Client connection info is: " & strClientConnectionInfo)

			'Verify that we have a NON EMPTY XML string
			If dalrivexTransaction.m_strTransactionXml = "" Then
				strEventError = "CDalrivexTransactionData transaction xml string is blank"
				WriteThreadError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, dbVelocity)
				sbCurrentThreadInfo = Nothing
				RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, "", strEventError)
				DecrementThreadCount()
				Exit Sub
			End If

			xmlDalrivexTransactionDataDoc = Nothing
			If Not LoadXmlDoc(dalrivexTransaction.m_strTransactionXml, xmlDalrivexTransactionDataDoc, False) Then
				' The raw payload is included so the rejected data can be seen in the log.
				strEventError = "Unexpected error: CDalrivexTransactionData transaction xml is not valid xml; received data is '" & dalrivexTransaction.m_strTransactionXml & "'"
				WriteThreadError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, dbVelocity)
				sbCurrentThreadInfo = Nothing
				RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, "", strEventError)
				DecrementThreadCount()
				Exit Sub
			End If

			' Get dalrivex root node from xml data, which is the root node
			xmlPacsRootNode = GetRootNode(xmlDalrivexTransactionDataDoc)
			If xmlPacsRootNode Is Nothing Then
				strEventError = "Unexpected error: root node not found in incoming xml data"
				WriteThreadError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, dbVelocity)
				sbCurrentThreadInfo = Nothing
				RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, "", strEventError)
				DecrementThreadCount()
				Exit Sub
			End If

			'Get the access denied status of this Transaction
			If Not LoadAccessGranted(xmlPacsRootNode, fIsAccessGrant, strEventError) Then
				strEventError = "LoadAccessGranted failed with error: " & strEventError
				WriteThreadError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, dbVelocity)
				sbCurrentThreadInfo = Nothing
				RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, "", strEventError)
				DecrementThreadCount()
				Exit Sub
			End If

			' Denied transactions are logged and dropped without raising any event, because they
			' are not failures of this service.
			If fIsAccessGrant = False Then
				'Do not write the transaction to the transaction file, simply write to the log and save to Velocity
				' This will happen on regular user transactions that are denied access.
				sbCurrentThreadInfo.AppendLine("Current DalriVex transaction is NOT an Access Grant; This transaction is being ignored")
				WriteAllThreadInfo(sbCurrentThreadInfo, dbVelocity)
				sbCurrentThreadInfo = Nothing

				DecrementThreadCount()
				Exit Sub
			Else
				'Our transaction IS an AccessGrant
				objPrintedInfo = Nothing
				imgPhoto = Nothing
				' objPrintedInfo is filled ByRef and its m_strName is read right after. A True
				' return must therefore leave it set.
				If Not LoadPivData(xmlPacsRootNode, sbCurrentThreadInfo, imgPhoto, objPrintedInfo, strEventError, True) Then
					strEventError = "LoadPivData failed: " & strEventError
					WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
					sbCurrentThreadInfo = Nothing
					RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, "", strEventError)
					DecrementThreadCount()
					Exit Sub
				End If

				'update first and last name variables
				strFirstName = ""
				strLastName = ""
				' The parsed names are used only when a new user is created, and in the log lines.
				ParseFirstLastName(objPrintedInfo.m_strName, strFirstName, strLastName)

				'load PIV and/or Card certificate data and build UDF value string
				strReaderIP = ""
				strUdfValueWithFascnInfo = ""
				bPivCertificate = Nothing
				bCardCertificate = Nothing
				fPivCertIsValid = False
				fCardCertIsValid = False
				fIsPivIAuthCard = False
				' Unlike LoadPivData, this call reads from the whole document rather than the root
				' node. It fills the cert byte arrays and the m_strValue of each UDF passed in.
				If Not LoadReaderCertData(True, sbCurrentThreadInfo, xmlDalrivexTransactionDataDoc, fascnUdfs, uuidUdf, strReaderIP,
										  strUdfValueWithFascnInfo, fIsPivIAuthCard, bPivCertificate, bCardCertificate, strEventError) Then
					'if the reader data fails to load
					' we should handle our 2 cases differently depending on if access was granted or denied
					' if access was granted this is an unexpected result and we log an error and exit
					' If access was denied this could very likely be because of were using enhanced access (verifying larger access rights
					' than just certificate validation) and the user doesn't have those rights
					' in this case we're not interested in processing this user/reader/transaction,
					' its considered normal business and in not the point of what this service is for.
					' If this is the case then, we silently log to the log file and exit from the processing of this transaction
					If fIsAccessGrant = False Then
						' If we couldn't load Reader Cert data with an Access Denied transaction then don't log the error
						' simply log the fact that we are ignoring this event (along with all of its transactions) with the risk
						' that this event is somehow invalid and may show up in the future with an access grant or that we may
						' be missing an event because the user was not configured for enrollment.
						If MyGlobals.g_fLogAllTransactions Then
							sbCurrentThreadInfo.AppendLine("The current transaction (Access Denied) is not configured for enrollment.  This transaction is being ignored")
							WriteAllThreadInfo(sbCurrentThreadInfo, dbVelocity)
							sbCurrentThreadInfo = Nothing
						End If
						DecrementThreadCount()
						Exit Sub

					Else
						' The full incoming XML is appended so the failing transaction can be
						' reproduced from the log.
						strEventError = "LoadReaderCertData failed: " & strEventError & "; incoming transaction data is: " & vbNewLine & xmlDalrivexTransactionDataDoc.OuterXml
						WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
						sbCurrentThreadInfo = Nothing
						RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
						DecrementThreadCount()
						Exit Sub
					End If
				End If
				strAccessTypeText = If(fIsAccessGrant, "ACCESS GRANTED", "ACCESS DENIED")
				sbCurrentThreadInfo.AppendLine("Successfully loaded DalriVex data; DalriVex Reader's IP address is '" & strReaderIP & "', transaction type is '" & strAccessTypeText & "'")
				sbCurrentThreadInfo.AppendLine("PrintedInformation Name for current PIV card is '" & objPrintedInfo.m_strName & "', (Parsed FirstName='" & strFirstName & "', LastName='" & strLastName & "')")
				If fIsPivIAuthCard Then
					sbCurrentThreadInfo.AppendLine("This is a PIV-I card user!  fascn info is: " & strUdfValueWithFascnInfo)
				Else
					sbCurrentThreadInfo.AppendLine("This is a PIV card user; fascn info is: " & strUdfValueWithFascnInfo)
				End If

				'Validate the UDF values from our PIV card 
				If fIsPivIAuthCard = False Then
					' For PIV cards, every configured FASCN UDF must have been filled by
					' LoadReaderCertData. The lookup below is passed the whole array, so one empty
					' value stops the transaction.
					For Each udf As CConfig.CFascnUDF In fascnUdfs
						If udf.m_strValue = "" Then
							strEventError = "Unable to check current Velocity user's FASCN values; UDF value not loaded for UDF type '" & udf.FieldName & "'"
							WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
							sbCurrentThreadInfo = Nothing
							RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
							DecrementThreadCount()
							Exit Sub
						End If
					Next
				Else
					' PIV-I cards are matched on the single UUID UDF instead of the FASCN set.
					If uuidUdf.m_strValue = "" Then
						strEventError = "Unable to enroll for current Velocity user's UUID value; UDF value not loaded for UUID"
						WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
						sbCurrentThreadInfo = Nothing
						RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
						DecrementThreadCount()
						Exit Sub
					End If
				End If

				'Verify (in Velocity) that this user is not already enrolled
				'	this will also check that for existing users that their names match
				intHostUserId = -1
				strPersonalId = ""
				' PIV cards always use the FASCN lookup. PIV-I cards use it too when
				' m_personalIDUnique is set. Otherwise PIV-I cards fall to the UUID lookup in the
				' Else branch.
				If fIsPivIAuthCard = False Or m_personalIDUnique Then
					If m_personalIDUnique Then
						' With m_personalIDUnique set, the lookup is tried first with the last
						' argument True. Only if no user is found is it tried again with False.
						' Both calls write the same ByRef outputs, so the second call replaces
						' intHostUserId and strPersonalId.
						If Not dbVelocity.CheckUserWithUDFValues(fascnUdfs, fUserAlreadyRegistered, intHostUserId, strPersonalId, strEventError, True) Then
							strEventError = "CheckUserWithUDFValues failed with error: " & strEventError
							WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
							RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
							sbCurrentThreadInfo = Nothing
							DecrementThreadCount()
							Exit Sub
						End If
						If Not fUserAlreadyRegistered Then
							If Not dbVelocity.CheckUserWithUDFValues(fascnUdfs, fUserAlreadyRegistered, intHostUserId, strPersonalId, strEventError, False) Then
								strEventError = "CheckUserWithUDFValues failed with error: " & strEventError
								WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
								RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
								sbCurrentThreadInfo = Nothing
								DecrementThreadCount()
								Exit Sub
							End If
						End If
					Else
						If Not dbVelocity.CheckUserWithUDFValues(fascnUdfs, fUserAlreadyRegistered, intHostUserId, strPersonalId, strEventError, False) Then
							strEventError = "CheckUserWithUDFValues failed with error: " & strEventError
							WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
							RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
							sbCurrentThreadInfo = Nothing
							DecrementThreadCount()
							Exit Sub
						End If
					End If
					' If updating existing certs is enabled, an existing user continues through
					' the cert checks and the update below. If it is disabled, the transaction
					' ends here as already registered and nothing in Velocity is changed.
					If fUserAlreadyRegistered Then
						If g_fUpdateExistingUserCerts Then
							sbCurrentThreadInfo.AppendLine("Velocity user with id '" & intHostUserId & "' has matching FASCN UDF values for the current PIV card.  " & _
														   "Matching FASCN users are found in velocity using the configured UDF values: " & GetFascnUdfsFieldNumbers(fascnUdfs) & vbNewLine & _
														   "The UDF values found for the current PIV Card are: " & strUdfValueWithFascnInfo)
						Else
							sbCurrentThreadInfo.AppendLine("Velocity user with id '" & intHostUserId & "' has matching FASCN UDF values for the current PIV card.  " & _
														   "No action will be taken since this user has already been registered; Matching FASCN users are found in velocity using the configured UDF values: " & GetFascnUdfsFieldNumbers(fascnUdfs) & vbNewLine & _
														   "The UDF values found for the current PIV Card are: " & strUdfValueWithFascnInfo)
							WriteAllThreadInfo(sbCurrentThreadInfo, dbVelocity)
							Dim evt As New CUnattendedEnrollmentEvent.CProcessedDalrivexAlreadyRegisteredUserEvent("UnattenedEnrollment", strDalrivexIP, objPrintedInfo.m_strName, intHostUserId)
							Dim strVelEvtError As String = ""
							' A failure to log to Velocity is reported to the event log and the
							' log file only. It does not change the outcome or the event raised.
							If Not LogExistingUserFoundToVelocity(dbVelocity, evt, strVelEvtError) Then
								strVelEvtError = "LogExistingUserFoundToVelocity failed for client " & strClientConnectionInfo & "; " & strVelEvtError
								WriteToEventLog(strVelEvtError, EventLogEntryType.Error)
								WriteToLog(strVelEvtError & vbNewLine, True)
							End If
							evt = Nothing

							RaiseEvent DalrivexUserAlreadyRegistered(strDalrivexIP, objPrintedInfo.m_strName, intHostUserId)
							sbCurrentThreadInfo = Nothing
							DecrementThreadCount()
							Exit Sub
						End If
					End If
				Else
					'look for other users with similar uuid's by checking the name on the card with the users that have this
					' name as a first and last name in Velocity.
					' This is done using the UUID udf value
					If Not dbVelocity.CheckUserWithUuidUDFValue(uuidUdf, fUserAlreadyRegistered, intHostUserId, strPersonalId, strEventError) Then
						strEventError = "CheckUserWithUuidUDFValue failed with error: " & strEventError
						WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
						RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
						sbCurrentThreadInfo = Nothing
						DecrementThreadCount()
						Exit Sub
					End If
					If fUserAlreadyRegistered Then
						' For PIV-I matches the log reuses strUdfValueWithFascnInfo, which holds
						' the UUID value on these cards.
						If g_fUpdateExistingUserCerts Then
							sbCurrentThreadInfo.AppendLine("Velocity user with id '" & intHostUserId & "' has matching UUID UDF value for the current PIV-I card.  " & _
														   "Matching UUID users are found in velocity using the configured UDF value: " & GetUuidUdfFieldNumber(uuidUdf) & vbNewLine & _
														   "The UDF value found for the current PIV-I Card is: " & strUdfValueWithFascnInfo)
						Else
							sbCurrentThreadInfo.AppendLine("Velocity user with id '" & intHostUserId & "' has matching UUID UDF value for the current PIV-I card.  " & _
														   "No action will be taken since this user has already been registered; Matching UUID users are found in velocity using the configured UDF value: " & GetUuidUdfFieldNumber(uuidUdf) & vbNewLine & _
														   "The UDF value found for the current PIV-I Card is: " & strUdfValueWithFascnInfo)
							WriteAllThreadInfo(sbCurrentThreadInfo, dbVelocity)
							Dim evt As New CUnattendedEnrollmentEvent.CProcessedDalrivexAlreadyRegisteredUserEvent("UnattenedEnrollment", strDalrivexIP, objPrintedInfo.m_strName, intHostUserId)
							Dim strVelEvtError As String = ""
							If Not LogExistingUserFoundToVelocity(dbVelocity, evt, strVelEvtError) Then
								strVelEvtError = "LogExistingUserFoundToVelocity failed for client " & strClientConnectionInfo & "; " & strVelEvtError
								WriteToEventLog(strVelEvtError, EventLogEntryType.Error)
								WriteToLog(strVelEvtError & vbNewLine, True)
							End If
							evt = Nothing

							RaiseEvent DalrivexUserAlreadyRegistered(strDalrivexIP, objPrintedInfo.m_strName, intHostUserId)
							sbCurrentThreadInfo = Nothing
							DecrementThreadCount()
							Exit Sub
						End If
					End If
				End If

				If Not fUserAlreadyRegistered Then
					If Not fIsPivIAuthCard Then
						sbCurrentThreadInfo.AppendLine("User not found in Velocity for the current user!  New user will be created with first name '" &
													   strFirstName & "' and last name '" & strLastName & "' with the following FASCN UDF values for the current PIV card: " & strUdfValueWithFascnInfo)
					Else
						sbCurrentThreadInfo.AppendLine("User not found in Velocity for the current user!  New user will be created with first name '" &
													   strFirstName & "' and last name '" & strLastName & "' with the following UUID UDF value for the current PIV-I card: " &
													   uuidUdf.m_strValue)
					End If
				End If

				'Verify that we have a valid validate Cert for each cert that we wish to verify in this configuration
				For i As Integer = 1 To 2


					Dim fPerformCertCheck As Boolean = False
					Dim bCertData As Byte() = Nothing
					Dim strCertType As String = ""
					If i = 1 Then ' we start with the PIV cert
						fPerformCertCheck = g_fCheckPivCert
						bCertData = bPivCertificate
						strCertType = "PIV"
					ElseIf i = 2 Then ' now check the card cert
						fPerformCertCheck = g_fCheckCardCert
						bCertData = bCardCertificate
						strCertType = "CARD"
					End If

					If fPerformCertCheck Then

						sbCurrentThreadInfo.AppendLine("About to check " & strCertType & " AuthCert certificate...")

						Dim strCertName As String = ""
						Dim strCertMessage As String = ""
						Dim strCheckCertError As String = ""
						Dim enCertMessageType As CCertFunctions.enCertMessageType
						' The validator is picked by g_eCheckCertApi and, for EvsaTor, by
						' g_eCheckCertType (OCSP or SCVP). An unrecognised value is treated as a
						' check error, so the cert is never silently skipped.
						If g_eCheckCertApi = MyGlobals.enCheckCertApi.cmCorestreet Then
							If Not CCertFunctions.CheckCertWithCorestreet(GetCertValidatorFile(), bCertData, strCertName, strCertMessage, enCertMessageType, strEventError) Then
								strCheckCertError = "CheckCertWithCorestreet failed with error: " & strEventError
							End If
						ElseIf g_eCheckCertApi = MyGlobals.enCheckCertApi.cmEvsator Then
							If g_eCheckCertType = MyGlobals.enCheckCertType.ctOcsp Then
								If Not CEvsaTor.CheckCertWithOCSP(GetCertValidatorFile(), bCertData, g_strEvsatorLicense, g_arrEvsatorOcspUrls, strCertName, strCertMessage, enCertMessageType, strEventError, g_intEvsatorTimeout) Then
									strCheckCertError = "CheckCertWithOCSP failed with error: " & strEventError
								End If
							ElseIf g_eCheckCertType = MyGlobals.enCheckCertType.ctScvp Then
								If Not CEvsaTor.CheckCertWithSCVP(GetCertValidatorFile(), bCertData, g_strEvsatorLicense, g_strEvsatorScvpUrl, strCertName, strCertMessage, enCertMessageType, strEventError, g_intEvsatorTimeout) Then
									strCheckCertError = "CheckCertWithSCVP failed with error: " & strEventError
								End If
							Else
								strCheckCertError = "Unexpected error: unrecognized CheckCertType value '" & g_eCheckCertType.ToString & "'"
							End If
						Else
							strCheckCertError = "Unexpected error: unrecognized CheckCertApi value '" & g_eCheckCertApi.ToString & "'"
						End If

						' This branch covers a validator call that failed or was not recognised. A
						' check that completed but returned a non-valid status is handled in the
						' Else branch. Both end the transaction.
						If strCheckCertError <> "" Then
							strEventError = "ERROR checking " & strCertType & " AuthCert certificate: " & strCheckCertError
							Dim strVelEvtError As String = ""
							' The Velocity logging error is appended to the message rather than
							' reported on its own, so both failures appear in one entry.
							If Not LogCheckCertErrorToVelocity(dbVelocity, New CCertCheckEvent.CCertCheckErrorEvent("UnattenedEnrollment", strCheckCertError), strVelEvtError) Then
								strEventError &= vbNewLine & "LogCheckCertErrorToVelocity failed: " & strVelEvtError
							End If
							WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
							RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
							sbCurrentThreadInfo = Nothing
							DecrementThreadCount()
							Exit Sub

						Else
							' Only mtValidCert passes. mtInvalidCert, mtCertError and any other
							' status all end the transaction, after logging a matching event to
							' Velocity.
							If enCertMessageType <> CCertFunctions.enCertMessageType.mtValidCert Then
								strEventError = "CheckCert did not return a valid cert status; CertName='" & strCertName & "'; CertMessageType='" & CCertFunctions.GetCertMessageTypeString(enCertMessageType) & "'; CertMessage='" & strCertMessage & "'"

								Dim evtCertCheck As CCertCheckEvent = Nothing
								If enCertMessageType = CCertFunctions.enCertMessageType.mtInvalidCert Then
									evtCertCheck = New CCertCheckEvent.CInvalidCertEvent("UnattenedEnrollment", strCertType, strCertName)
								ElseIf enCertMessageType = CCertFunctions.enCertMessageType.mtCertError Then
									evtCertCheck = New CCertCheckEvent.CCertCheckErrorEvent("UnattenedEnrollment", "CheckCert returned error: " & strCertMessage)
								Else
									evtCertCheck = New CCertCheckEvent.CCertCheckErrorEvent("UnattenedEnrollment", "valid cert status not returned")
								End If
								Dim strVelEvtError As String = ""
								If Not LogCertCheckEventToVelocity(dbVelocity, evtCertCheck, strVelEvtError) Then
									strEventError &= vbNewLine & "LogCertCheckEventToVelocity failed: " & strVelEvtError
								End If
								WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
								RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
								sbCurrentThreadInfo = Nothing
								DecrementThreadCount()
								Exit Sub
							Else
								'Good cert check
								sbCurrentThreadInfo.AppendLine("Valid " & strCertType & " cert found with CertName='" & strCertName & "'!")
								If i = 1 Then ' we start with the PIV cert
									fPivCertIsValid = True
								ElseIf i = 2 Then ' now check the card cert
									fCardCertIsValid = True
								End If

								'create a log event in velocity
								Dim strVelEvtError As String = ""
								' A failure to log the valid-cert event only adds a line to the
								' thread info. The cert still counts as valid.
								If Not LogValidCertFoundToVelocity(dbVelocity,
																   New CCertCheckEvent.CValidCertEvent("UnattenedEnrollment", strCertType, strCertName),
																   strVelEvtError) Then
									sbCurrentThreadInfo.AppendLine("ERROR!  LogValidCertFoundToVelocity failed with error: " & strVelEvtError)
								End If
							End If
						End If
					End If


				Next

				'NOTE: this function will also write the current thread info and clean up the events
				If fUserAlreadyRegistered Then
					' On success this branch does not exit. It falls through to
					' ProcessExistingUser below, which ends the transaction. Only the failure
					' branch decrements and exits here.
					If g_fUpdateExistingUserCerts Then
						'NOTE: this section will also DecrementThreadCount()
						Dim fPIVCertsWereUpdated As Boolean
						Dim fCardCertWasUpdated As Boolean
						If Not UpdateExistingUserCerts(dbVelocity, intHostUserId, bPivCertificate, bCardCertificate,
													   fPivCertIsValid, fCardCertIsValid, sbCurrentThreadInfo, strEventError,
													   fPIVCertsWereUpdated, fCardCertWasUpdated) Then

							strEventError = "UpdateExistingUserCerts failed with error: " & strEventError
							WriteDalrivexThreadAndUpdateVelocityCertsEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, strDalrivexIP, dbVelocity)

							RaiseEvent DalrivexUserAlreadyRegisteredCertUpdateFailed(strDalrivexIP, objPrintedInfo.m_strName, intHostUserId, strEventError)
							sbCurrentThreadInfo = Nothing
							DecrementThreadCount()
							Exit Sub
						Else
							WriteToLog("About to write all thread info", True)
							WriteAllThreadInfo(sbCurrentThreadInfo, dbVelocity)
							Dim evt As New CUnattendedEnrollmentEvent.CUpdateDalrivexCertsSucceededEvent("UnattenedEnrollment", strDalrivexIP, intHostUserId)
							Dim strVelEvtError As String = ""
							If Not LogEnrollmentEventToVelocity(dbVelocity, evt, strVelEvtError) Then
								strVelEvtError = "LogEnrollmentEventToVelocity failed for client " & strClientConnectionInfo & "; " & strVelEvtError
								WriteToEventLog(strVelEvtError, EventLogEntryType.Error)
								WriteToLog(strVelEvtError & vbNewLine, True)
							End If
							evt = Nothing

							' The two flags report which certs UpdateExistingUserCerts actually
							' changed.
							RaiseEvent DalrivexUserAlreadyRegisteredCertsUpdated(strDalrivexIP, objPrintedInfo.m_strName, intHostUserId,
																			fPIVCertsWereUpdated, fCardCertWasUpdated)
						End If
					Else
						'This shouldn't happen but just in case write the error and exit
						strEventError = "Unexpected error!  UpdateExistingUserCerts is turned off for existing user!"
						WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
						RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
						sbCurrentThreadInfo = Nothing
						DecrementThreadCount()
						Exit Sub
					End If
				End If

				'Get the new user person group id, if one is configured
				Dim fAddUserToPersonGroup As Boolean = False
				Dim intPersonGroupId As Integer = -1
				If Not fUserAlreadyRegistered Then
					If g_strNewUserPersonGroup <> "" And Not fUserAlreadyRegistered Then
						sbCurrentThreadInfo.AppendLine("About to get id for new user person group '" & g_strNewUserPersonGroup & "'...")
						' A False return with no error text means the group name was not found. A
						' missing configured group stops the transaction before SaveNewUser, so no
						' user is created without its group.
						If Not dbVelocity.GetPersonGroupId(g_strNewUserPersonGroup, intPersonGroupId, strEventError) Then
							'Note if no error was returned then write the approriate error (otherwise use the returned
							' error
							If strEventError = "" Then
								strEventError = "PersonGroup with name '" & g_strNewUserPersonGroup & "' was not found in Velocity"
							Else
								strEventError = "GetPersonGroupId failed with error: " & strEventError
							End If

							WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
							RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
							sbCurrentThreadInfo = Nothing
							DecrementThreadCount()
							Exit Sub
						Else
							sbCurrentThreadInfo.AppendLine("ID: '" & intPersonGroupId & "' was found for person group '" & g_strNewUserPersonGroup & "'")
							fAddUserToPersonGroup = True
						End If
					Else
						If Not fUserAlreadyRegistered Then
							sbCurrentThreadInfo.AppendLine("New user will NOT be added to a person group!")
						End If
					End If
				Else
					sbCurrentThreadInfo.AppendLine("Since we have a pre-existing user we won't be creating a new one but we will update them instead")
				End If

				'Save the user in velocity
				Dim intVelocityHostUserId As Integer
				' SaveNewUser returns the new id, and intHostUserId is replaced with it. Every
				' later step, including rollback and PAM enrollment, uses that id.
				If Not fUserAlreadyRegistered Then 'note if the user is already registered then we just update their info, not saving from scratch.
					If Not SaveNewUser(dbVelocity, strFirstName, strLastName, sbCurrentThreadInfo, intVelocityHostUserId, strEventError) Then
						strEventError = "SaveNewUser failed with error: " & strEventError
						WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
						RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
						sbCurrentThreadInfo = Nothing
						DecrementThreadCount()
						Exit Sub
					End If
					' From here on, intHostUserId refers to the newly created user.
					intHostUserId = intVelocityHostUserId
				End If

				If Not fUserAlreadyRegistered Then 'note if the user is already registered then we just update their info, not saving from scratch.
					If fAddUserToPersonGroup Then
						' intVelocityHostUserId is the id just saved, which equals intHostUserId
						' at this point.
						If Not CertSdk.CApi.AddUserToPersonGroup(dbVelocity.m_strSqlServerName, dbVelocity.m_strDbName, dbVelocity.m_strAppRolePassword, intVelocityHostUserId, intPersonGroupId, strEventError) Then
							strEventError = "AddUserToPersonGroup failed with error: " & strEventError
							WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
							RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
							sbCurrentThreadInfo = Nothing
							DecrementThreadCount()
							Exit Sub
						Else
							sbCurrentThreadInfo.AppendLine("Successfully added user with id '" & intVelocityHostUserId & "' to person group id '" & intPersonGroupId & "'")
						End If
					End If
				End If

				Dim bUserHasBeenRegistered As Boolean = False
				Dim bPamEnrollmentFailed As Boolean
				Dim intBadgeId As Integer
				' The existing-user path always exits inside this block, on both success and
				' failure. Only newly created users reach the person-group save, PAM enrollment
				' and DalrivexUserRegistered below.
				If fUserAlreadyRegistered Then
					'Update the users Card info
					If Not ProcessExistingUser(dbVelocity, intHostUserId, fascnUdfs, fIsPivIAuthCard, uuidUdf, imgPhoto,
											   bPivCertificate, bCardCertificate, fPivCertIsValid, fCardCertIsValid,
											   sbCurrentThreadInfo, bPamEnrollmentFailed, intBadgeId, strEventError, objPrintedInfo) Then
						strEventError = "Failed to update users UDFs " & strEventError
						WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
						RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
						sbCurrentThreadInfo = Nothing
						DecrementThreadCount()
						Exit Sub
					Else
						'NOTE: this would happen if an existing registered user has their updated info sucessfully done
						'If we say the user is registered as true, we wouldn't get the event.
						DecrementThreadCount()
						Exit Sub

					End If
				Else
					If Not ProcessNewUser(dbVelocity, intHostUserId, fascnUdfs, fIsPivIAuthCard, uuidUdf, imgPhoto,
										  bPivCertificate, bCardCertificate, fPivCertIsValid, fCardCertIsValid,
										  sbCurrentThreadInfo, bPamEnrollmentFailed, intBadgeId, strEventError, objPrintedInfo) Then

						strEventError = "ProcessNewUser failed with error: " & strEventError

						' The saved user record is left in place. Clearing its identifying UDFs
						' keeps a later transaction for the same card from matching this partial
						' user, per the warnings below. A clearing failure is only appended as a
						' warning and does not change the outcome.
						Dim strClearingError As String = ""
						If Not fIsPivIAuthCard Then
							If Not ClearFascnUdfs(dbVelocity, intHostUserId, fascnUdfs, strClearingError) Then
								strEventError &= vbNewLine & "WARNING: ClearFascnUdfs failed with error: " & strClearingError &
									"; this user may not be able to be processed until the FASCN values are cleared manually"
							End If
						Else
							If Not ClearUuidUdf(dbVelocity, intHostUserId, uuidUdf, strClearingError) Then
								strEventError &= vbNewLine & "WARNING: ClearUuidUdf failed with error: " & strClearingError &
									"; this user may not be able to be processed until the UUID value is cleared manually"
							End If
						End If

						' bPamEnrollmentFailed and intBadgeId come back from ProcessNewUser. When
						' the flag is set, the half-created credential is deleted as well.
						If bPamEnrollmentFailed Then
							strClearingError = ""
							With dbVelocity
								If Not CertSdk.CApi.DeleteCredential(.m_strSqlServerName, .m_strDbName, .m_strAppRolePassword, intHostUserId, intBadgeId, strClearingError) Then
									strEventError &= vbNewLine & "WARNING: DeleteCredential failed for incompletely created credential with error: " & strClearingError &
										"; this user may not be able to be processed until this credential is deleted manually"
								End If
							End With
						End If

						WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
						RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
						sbCurrentThreadInfo = Nothing
						DecrementThreadCount()
						Exit Sub
					End If

					' This is set only after ProcessNewUser succeeds, and it gates the success
					' event below.
					sbCurrentThreadInfo.AppendLine("Velocity user successfully processed with host user id '" & intHostUserId & "'")
					bUserHasBeenRegistered = True
				End If

				' PAM enrollment needs the PIV cert bytes even when g_fCheckPivCert is off. If
				' they are Nothing, the transaction fails after the user has already been saved.
				If g_fDoPamEnrollment Then
					sbCurrentThreadInfo.AppendLine("About to enroll AuthCert certificate as a PAM credential...")
					Dim strBadgeId As String = ""

					If bPivCertificate Is Nothing Then
						strEventError = "PIV Cert data is NULL, unable to enroll PAM credential!"
						WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
						RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
						sbCurrentThreadInfo = Nothing
						DecrementThreadCount()
						Exit Sub
					End If
					If Not EnrollPamCredential(intHostUserId, dbVelocity, bPivCertificate, fascnUdfs, strBadgeId, sbCurrentThreadInfo, strEventError) Then
						strEventError = "EnrollPamCredential failed with error: " & strEventError
						WriteDalrivexThreadAndVelocityEventError(sbCurrentThreadInfo, strEventError, strClientConnectionInfo, fIsAccessGrant, strDalrivexIP, dbVelocity)
						RaiseEvent DalrivexUserRegistrationFailed(strDalrivexIP, objPrintedInfo.m_strName, strEventError)
						sbCurrentThreadInfo = Nothing
						DecrementThreadCount()
						Exit Sub
					Else
						sbCurrentThreadInfo.AppendLine("Successfully enrolled PAM credential with badge id '" & strBadgeId & "'")
					End If

				End If

				'NOTE: everything was successful, write to the logs, cleanup, raise the success event and exit
				WriteAllThreadInfo(sbCurrentThreadInfo, dbVelocity)

				' The thread info is written before the success event is logged and raised. A
				' Velocity logging failure here still raises DalrivexUserRegistered.
				If bUserHasBeenRegistered Then
					Dim strVelEvtError As String = ""
					Dim evt As New CUnattendedEnrollmentEvent.CDalrivexRegistrationSucceededEvent("UnattenedEnrollment", strDalrivexIP, objPrintedInfo.m_strName, intHostUserId, intBadgeId)
					If Not LogUserRegisteredToVelocity(dbVelocity, evt, strVelEvtError) Then
						strVelEvtError = "LogUserRegisteredToVelocity failed for client " & strClientConnectionInfo & "; " & strVelEvtError
						WriteToEventLog(strVelEvtError, EventLogEntryType.Error)
						WriteToLog(strVelEvtError & vbNewLine, True)
					End If
					evt = Nothing

					RaiseEvent DalrivexUserRegistered(strDalrivexIP, objPrintedInfo.m_strName, intHostUserId, intBadgeId)
				End If

				sbCurrentThreadInfo = Nothing
				DecrementThreadCount()
			End If

		Catch ex As Exception
			' Exceptions, including a failed cast of the collection items, are written to the log
			' file only. No failure event is raised from here.
			WriteToLog("Exception in ProcessBraveVanTransaction: " & ex.ToString, True)
			DecrementThreadCount()
		End Try

	End Sub

End Class
