Imports EnrollListener

Partial Friend Class ServiceFunctions

#Region "ProcessEnrollmentForUI Method Helpers"
    Private Sub ProcessEnrollmentForUI(objCollection As Object)
        Dim sbThread As New System.Text.StringBuilder
        sbThread.AppendLine("Processing cert for event received at: " & Now.ToString())

        IncrementThreadCount()

        Dim objThreadValues As Microsoft.VisualBasic.Collection = objCollection
        Dim intClientConnectionId As Integer = objThreadValues.Item(1)
        Dim objPerson As IPersonInfo = objThreadValues.Item(2)
        Dim arrFascnUdfs() As AlveZa.CConfig.CFascnUDF = objThreadValues.Item(3)
        Dim objUuidUdf As AlveZa.CConfig.CUuidUDF = objThreadValues.Item(4)
        Dim objDb As CDb = objThreadValues.Item(5)
        Dim objThread As Threading.Thread = objThreadValues.Item(6)
        objThreadValues = Nothing
        objCollection = Nothing

        Dim strClientConnectionInfo As String = "(Client Id = '" & intClientConnectionId & "')"
        sbThread.AppendLine("Client connection info is: " & strClientConnectionInfo)

        Dim strError As String = ""
        Dim fResponse As Boolean = False
        Dim statusPivCert As CertificateStatus = CertificateStatus.NotTaken
        Dim statusCardCert As CertificateStatus = CertificateStatus.NotTaken
        Dim bPivCert() As Byte = Nothing
        Dim bCardCert() As Byte = Nothing
        Dim fPivCertFound As Boolean = False
        Dim fCardCertFound As Boolean = False
        Dim bPersonImage() As Byte = Nothing
        Dim fFoundPersonImage As Boolean = False
        Dim bCHUID() As Byte = Nothing

        If objPerson Is Nothing Then
            strError = "PersonInfo data is NULL"
            Dim strMessageL As String = ""
            If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strMessageL) Then
                strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strMessageL
            Else
                strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
            End If

            WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

            sbThread = Nothing

            DecrementThreadCount()
            Exit Sub
        End If

        'load the auth certs using the person data
        If Not GetAuthCertsFromPerson(objPerson, bPivCert, bCardCert, strError) Then
            strError = "GetAuthCertsFromPerson failed with error: " & strError
            Dim strMessageL As String = ""
            If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strMessageL) Then
                strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strMessageL
            Else
                strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
            End If

            WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

            sbThread = Nothing

            DecrementThreadCount()
            Exit Sub
        End If

        'load the person image
        Dim bmpPersonImage As System.Drawing.Bitmap = Nothing
        If Not GetPersonImageFromPerson(objPerson, fFoundPersonImage, bPersonImage, strError, bmpPersonImage) Then
            If fFoundPersonImage Then
                sbThread.AppendLine("WARNING: PersonImage data contained blank photo data; no photo will be saved for this user")
            Else
                strError = "GetPersonImageFromPerson failed with error: " & strError
                Dim strMessageL As String = ""
                If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strMessageL) Then
                    strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strMessageL
                Else
                    strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
                End If

                WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

                sbThread = Nothing

                DecrementThreadCount()
                Exit Sub
            End If
        End If

        If (bPivCert Is Nothing And bCardCert Is Nothing) = True Then
            If g_fDoEnrollmentCertChecks Then
                sbThread.AppendLine("WARNING, PivCert and CardCert data were both loaded with NULL values")
            End If
        ElseIf bPivCert Is Nothing = True Then
            sbThread.AppendLine("PivCert data is NULL, CardCert data was loaded from PersonInfo data!")
        ElseIf bCardCert Is Nothing = True Then
            sbThread.AppendLine("CardCert data is NULL, PivCert data was loaded from PersonInfo data!")
        Else
            sbThread.AppendLine("PivCert data and CardCert data were both loaded from PersonInfo data!")
        End If

        'get values we need from person object, and log warnings if anything will be missing later
        Dim strFirstName As String = objPerson.FirstName
        Dim strLastName As String = objPerson.LastName
        Dim intCredentialTemplate As Integer = objPerson.CredentialTemplate
        Dim intPivICredentialTemplate As Integer = objPerson.PivICredentialTemplate
        Dim fValidateCertificate As Boolean = objPerson.ValidateCertificate
        sbThread.AppendLine("PersonInfo data received with first name '" & strFirstName & "', last name '" & strLastName & "', credential template id '" & intCredentialTemplate & "', and PIV-I credential template id '" & intPivICredentialTemplate & "'")

        If g_fDoEnrollmentCertChecks = False Then
            sbThread.AppendLine("Checking certs during enrollment is turned OFF; this user's AuthCert will NOT be authenticated")
            fValidateCertificate = False
        Else
            If fValidateCertificate Then
                sbThread.AppendLine("PersonInfo.ValidateCertificate = true; this user's AuthCert will be authenticated!")
            Else
                sbThread.AppendLine("PersonInfo.ValidateCertificte = false; the AuthCert will NOT be authenticated")
            End If
        End If

        'get other values needed later
        If Not objPerson.CHUIDBytes Is Nothing Then
            bCHUID = objPerson.CHUIDBytes
            sbThread.AppendLine("objPerson.CHUIDBytes data was received with length: " & bCHUID.Length)
        Else
            sbThread.AppendLine("objPerson.CHUIDBytes data is NULL")
        End If

        'determine if this is a piv-i user or not
        Dim fIsPivIUser As Boolean = AlveZa.CConfig.IsPivIUser(m_fCheckPivIAgencyCodeOnly, objPerson.Agency.Value, objPerson.SystemCode.Value, objPerson.CredentialNo.Value)
        If fIsPivIUser Then
            sbThread.AppendLine("objPerson.Agency value is '" & objPerson.Agency.Value & "', objPerson.SystemCode value is '" & objPerson.SystemCode.Value & "', and objPerson.CredentialNo value is '" & objPerson.CredentialNo.Value & "'; this is a PIV-I card user!")
        Else
            sbThread.AppendLine("this person data is for a PIV card user!")
        End If

        'load the udf values for the person object
        Dim strNewUserFascnUdfs As String = ""
        Dim strOtherUdfs As String = ""
        Dim arrOtherUdfs() As CertSdk.CApi.CUdfValue = Nothing
        If Not fIsPivIUser Then
            If Not LoadPersonFascnData(objPerson, arrFascnUdfs, arrOtherUdfs, strNewUserFascnUdfs, strOtherUdfs, strError) Then
                strError = "LoadPersonFascnData failed: " & strError

                'send an error response to the client
                Dim strMessageL As String = ""
                If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strMessageL) Then
                    strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strMessageL
                Else
                    strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
                End If

                'log a message in the service log, velocity db, and the parent client form info control
                WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

                sbThread = Nothing

                DecrementThreadCount()
                Exit Sub
            End If
        Else
            If Not LoadPersonUuidData(objPerson, objUuidUdf, arrOtherUdfs, strOtherUdfs, strError) Then
                strError = "LoadPersonUuidData failed: " & strError

                'send an error response to the client
                Dim strMessageL As String = ""
                If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strMessageL) Then
                    strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strMessageL
                Else
                    strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
                End If

                'log a message in the service log, velocity db, and the parent client form info control
                WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

                sbThread = Nothing

                DecrementThreadCount()
                Exit Sub
            End If
        End If

        If Not fIsPivIUser Then
            For Each udf In arrFascnUdfs
                If udf.m_strValue = "" Then
                    strError = "Unable to enroll for current Velocity user's FASCN values; UDF value not loaded for UDF type '" & udf.FieldName & "'; User Enrollment is currently configured to use the following FASCN udf values: " & GetFascnUdfsFieldNumbers(arrFascnUdfs)

                    'send an error response to the client
                    Dim strMessageL As String = ""
                    If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strMessageL) Then
                        strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strMessageL
                    Else
                        strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
                    End If

                    'log a message in the service log, velocity db, and the parent client form info control
                    WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

                    sbThread = Nothing

                    DecrementThreadCount()
                    Exit Sub
                End If
            Next
        Else
            If objUuidUdf.m_strValue = "" Then
                strError = "Unable to enroll for current Velocity user's UUID value; UDF value not loaded for UUID; User Enrollment is currently configured to use the following udf value: " & GetUuidUdfFieldNumber(objUuidUdf)

                'send an error response to the client
                Dim strMessageL As String = ""
                If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strMessageL) Then
                    strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strMessageL
                Else
                    strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
                End If

                'log a message in the service log, velocity db, and the parent client form info control
                WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

                sbThread = Nothing

                DecrementThreadCount()
                Exit Sub
            End If
        End If

        'determine if a user already exists with the current fascn udf values (non-piv-i users) or uuid value (piv-i users)
        Dim fFoundMatchingFascn As Boolean = False
        Dim lngExistingUserId As Integer
        Dim strExistingFascnUdfs As String = ""
        If Not fIsPivIUser Then
            'check the database for a user match
            If Not objDb.CheckUserWithUDFValues(arrFascnUdfs, fFoundMatchingFascn, lngExistingUserId, strExistingFascnUdfs, strError) Then
                strError = "CheckUserWithUDFValues failed with error: " & strError

                'send an error response to the client
                Dim strMessageL As String = ""
                If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strMessageL) Then
                    strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strMessageL
                Else
                    strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
                End If

                'log a message in the service log, velocity db, and the parent client form info control
                WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

                sbThread = Nothing

                DecrementThreadCount()
                Exit Sub
            End If

            If fFoundMatchingFascn Then
                'log info at the thread and h-bridge level
                sbThread.AppendLine("Velocity user with id '" & lngExistingUserId & "' has matching FASCN UDF values for the current PIV card.  No action will be taken since this user has already been registered; Matching FASCN users are found in velocity using the configured UDF values: " & GetFascnUdfsFieldNumbers(arrFascnUdfs) & vbCrLf & "The UDF values found for the current PIV Card are: " & strNewUserFascnUdfs)
            End If
        Else
            'check the database for a user match
            If Not objDb.CheckUserWithUuidUDFValue(objUuidUdf, fFoundMatchingFascn, lngExistingUserId, strExistingFascnUdfs, strError) Then
                strError = "CheckUserWithUuidUDFValue failed with error: " & strError

                'send an error response to the client
                Dim strMessageL As String = ""
                If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strMessageL) Then
                    strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strMessageL
                Else
                    strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
                End If

                'log a message in the service log, velocity db, and the parent client form info control
                WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

                sbThread = Nothing

                DecrementThreadCount()
                Exit Sub
            End If

            If fFoundMatchingFascn Then
                'log info at the thread and h-bridge level
                sbThread.AppendLine("Velocity user with id '" & lngExistingUserId & "' has matching UUID UDF value for the current PIV-I card.  No action will be taken since this user has already been registered; Matching UUID users are found in velocity using the configured UDF value: " & GetUuidUdfFieldNumber(objUuidUdf) & vbCrLf & "The UDF value found for the current PIV-I Card is: " & objUuidUdf.m_strValue)
            End If
        End If

        If fFoundMatchingFascn Then
            'send an response to the client letting them know that no action was taken because this user has already been registered
            strError = ""
            Dim strMessageL As String = ""
            If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strMessageL) Then
                strError = "SendEnrollmentForUIResponse failed with error: " & strMessageL
            Else
                sbThread.AppendLine("SendEnrollmentForUIResponse completed successfully")
            End If

            'log this scenario in velocity
            Dim objAlreadyRegisteredEvent As New CertSdk.CUIEnrollmentEvent.CProcessedAlreadyRegisteredUserEvent("EnrollmentListener", intClientConnectionId, lngExistingUserId)
            Dim strErrorL As String = ""
            If Not LogEnrollmentEventToVelocity(objDb, objAlreadyRegisteredEvent, strErrorL) Then
                strErrorL = "LogEnrollmentEventToVelocity failed for client " & strClientConnectionInfo & "; " & strErrorL
                If strError <> "" Then
                    strError &= vbCrLf & strErrorL
                Else
                    strError = strErrorL
                End If
            End If

            If strError <> "" Then
                WriteThreadError(sbThread, strError, strClientConnectionInfo)
            Else
                WriteAllThreadInfo(sbThread)
            End If

            sbThread = Nothing

            DecrementThreadCount()
            Exit Sub
        End If

        If Not fIsPivIUser Then
            sbThread.AppendLine("User not found in Velocity for the current user!  New user will be created with first name '" & objPerson.FirstName & "' and last name '" & objPerson.LastName & "' with the following FASCN UDF values for the current PIV card: " & strNewUserFascnUdfs)
            If arrOtherUdfs Is Nothing Then
                sbThread.AppendLine("No 'other', (non fascn) UDF values will be saved!")
            Else
                sbThread.AppendLine("This user has 'other', (non fascn) UDF values that will be saved: " & strOtherUdfs)
            End If
        Else
            sbThread.AppendLine("User not found in Velocity for the current user!  New user will be created with first name '" & objPerson.FirstName & "' and last name '" & objPerson.LastName & "' with the following UUID UDF value for the current PIV-I card: " & objUuidUdf.m_strValue)
            If arrOtherUdfs Is Nothing Then
                sbThread.AppendLine("No 'other', (non UUID) UDF values will be saved!")
            Else
                sbThread.AppendLine("This user has 'other', (non UUID) UDF values that will be saved: " & strOtherUdfs)
            End If
        End If

        'check the certs
        If fValidateCertificate Then
            Dim fPivCertOK As Boolean = False
            Dim fCardCertOK As Boolean = False

            For iCert As Integer = 1 To 2
                Dim fIsPivCert As Boolean = False
                Dim strDescription As String = ""
                Dim bCertToCheck() As Byte = Nothing
                If iCert = 1 Then
                    sbThread.AppendLine("About to check PIV AuthCert certificate...")
                    fIsPivCert = True
                    strDescription = "PIV"
                    bCertToCheck = bPivCert
                Else
                    sbThread.AppendLine("About to check CARD AuthCert certificate...")
                    strDescription = "CARD"
                    bCertToCheck = bCardCert
                End If

                If bCertToCheck Is Nothing Then
                    sbThread.AppendLine(strDescription & " cert data is NULL")
                Else
                    'verify the cert
                    Dim strCertName As String = ""
                    Dim strCertMessage As String = ""
                    Dim enCertType As CCertFunctions.enCertMessageType
                    Dim strCertResult As String = ""
                    If g_eCheckCertApi = enCheckCertApi.cmCorestreet Then
                        If Not CCertFunctions.CheckCertWithCorestreet(GetCertValidatorFile(), bCertToCheck, strCertName, strCertMessage, enCertType, strError) Then
                            strCertResult = "CheckCertWithCorestreet failed with error: " & strError
                        End If
                    ElseIf g_eCheckCertApi = enCheckCertApi.cmEvsator Then
                        If g_eCheckCertType = enCheckCertType.ctOcsp Then
                            If Not CEvsaTor.CheckCertWithOCSP(GetCertValidatorFile(), bCertToCheck, g_strEvsatorLicense, g_arrEvsatorOcspUrls, strCertName, strCertMessage, enCertType, strError, g_intEvsatorTimeout, 0, "", "") Then
                                strCertResult = "CheckCertWithOCSP failed with error: " & strError
                            End If
                        ElseIf g_eCheckCertType = enCheckCertType.ctScvp Then
                            If Not CEvsaTor.CheckCertWithSCVP(GetCertValidatorFile(), bCertToCheck, g_strEvsatorLicense, g_strEvsatorScvpUrl, strCertName, strCertMessage, enCertType, strError, g_intEvsatorTimeout) Then
                                strCertResult = "CheckCertWithSCVP failed with error: " & strError
                            End If
                        Else
                            strCertResult = "Unexpected error: unrecognized CheckCertType value '" & g_eCheckCertType.ToString & "'"
                        End If
                    Else
                        strCertResult = "Unexpected error: unrecognized CheckCertApi value '" & g_eCheckCertApi.ToString & "'"
                    End If

                    If strCertResult <> "" Then
                        'log a message in the service log, velocity db, and the parent client form info control
                        strError = "CheckCert failed for " & strDescription & " cert with error: " & strCertResult
                        Dim strErrorL As String = ""
                        If Not LogCheckCertErrorToVelocity(objDb, New CertSdk.CCertCheckEvent.CCertCheckErrorEvent("EnrollmentListener", strCertResult), strErrorL) Then
                            strError &= vbCrLf & "LogCheckCertErrorToVelocity failed: " & strErrorL
                        End If

                        'send an error response to the client
                        strErrorL = ""
                        If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strErrorL) Then
                            strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strErrorL
                        Else
                            strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
                        End If

                        'log a message in the service log, velocity db, and the parent client form info control
                        WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

                        sbThread = Nothing

                        DecrementThreadCount()
                        Exit Sub
                    End If

                    If enCertType <> CCertFunctions.enCertMessageType.mtValidCert Then
                        strError = "CheckCert for " & strDescription & " cert did not return a valid cert status; CertName='" & strCertName & "'; CertMessageType='" & CCertFunctions.GetCertMessageTypeString(enCertType) & "'; CertMessage='" & strCertMessage & "'"

                        Dim objEventL As CertSdk.CCertCheckEvent = Nothing
                        If enCertType = CCertFunctions.enCertMessageType.mtInvalidCert Then
                            objEventL = New CertSdk.CCertCheckEvent.CInvalidCertEvent("EnrollmentListener", strDescription, strCertName)
                        ElseIf enCertType = CCertFunctions.enCertMessageType.mtCertError Then
                            objEventL = New CertSdk.CCertCheckEvent.CCertCheckErrorEvent("EnrollmentListener", "CheckCert for " & strDescription & " cert returned error: " & strCertMessage)
                        Else
                            objEventL = New CertSdk.CCertCheckEvent.CCertCheckErrorEvent("EnrollmentListener", "valid cert status not returned for " & strDescription & " cert")
                        End If
                        Dim strErrorL As String = ""
                        If Not LogCertCheckEventToVelocity(objDb, objEventL, strErrorL) Then
                            strError &= vbCrLf & "LogCertCheckEventToVelocity failed: " & strErrorL
                        End If

                        If enCertType = CCertFunctions.enCertMessageType.mtInvalidCert Then
                            If fIsPivCert Then
                                statusPivCert = CertificateStatus.Failed
                            Else
                                statusCardCert = CertificateStatus.Failed
                            End If
                        End If

                        'send an error response to the client
                        strErrorL = ""
                        If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strErrorL) Then
                            strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strErrorL
                        Else
                            strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
                        End If

                        'log a message in the service log, velocity db, and the parent client form info control
                        WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

                        sbThread = Nothing

                        DecrementThreadCount()
                        Exit Sub
                    Else
                        If fIsPivCert Then
                            statusPivCert = CertificateStatus.Passed
                            fPivCertOK = True
                            fPivCertFound = True
                        Else
                            statusCardCert = CertificateStatus.Passed
                            fCardCertOK = True
                            fCardCertFound = True
                        End If
                        sbThread.AppendLine("Valid " & strDescription & " cert found with CertName='" & strCertName & "'!")

                        'log this event in velocity
                        Dim strErrorL As String = ""
                        If Not LogValidCertFoundToVelocity(objDb, New CertSdk.CCertCheckEvent.CValidCertEvent("EnrollmentListener", strDescription, strCertName), strErrorL) Then
                            sbThread.AppendLine("ERROR! LogValidCertFoundToVelocity failed with error: " & strErrorL)
                        End If
                    End If
                End If
            Next

            If fPivCertOK = False And fCardCertOK = False Then
                strError = "UNEXPECTED ERROR, PivCert and CardCert could not be checked"

                Dim strErrorL As String = ""
                If Not LogCheckCertErrorToVelocity(objDb, New CertSdk.CCertCheckEvent.CCertCheckErrorEvent("EnrollmentListener", strError), strErrorL) Then
                    strError &= vbCrLf & "LogCheckCertErrorToVelocity failed: " & strErrorL
                End If

                'send an error response to the client
                strErrorL = ""
                If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strErrorL) Then
                    strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strErrorL
                Else
                    strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
                End If

                'log a message in the service log, velocity db, and the parent client form info control
                WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

                sbThread = Nothing

                DecrementThreadCount()
                Exit Sub
            End If
        End If

        'looks ok; create a new velocity user for the current fascn values
        Dim intUserId As Integer
        If Not SaveNewUser(objDb, strFirstName, strLastName, sbThread, intUserId, strError) Then
            strError = "SaveNewUser failed with error: " & strError

            'send an error response to the client
            Dim strMessageL As String = ""
            If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strMessageL) Then
                strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strMessageL
            Else
                strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
            End If

            'log a message in the service log, velocity db, and the parent client form info control
            WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

            sbThread = Nothing

            DecrementThreadCount()
            Exit Sub
        End If

        'update user object with created user id
        lngExistingUserId = intUserId

        'update user object with updated user info
        Dim fReusedPivCard As Boolean = False
        Dim fPivCardAlreadyEnrolledSuccessfully As Boolean = False
        Dim credentialId As Integer = 0
        If Not ProcessNewUser(objDb, lngExistingUserId, arrFascnUdfs, arrOtherUdfs, fIsPivIUser, objUuidUdf, bPersonImage, bPivCert, bCardCert, fPivCertFound, fCardCertFound, objPerson.CredentialTemplate, objPerson.PivICredentialTemplate, sbThread, fReusedPivCard, credentialId, strError) Then
            strError = "ProcessNewUser failed with error: " & strError

            'send an error response to the client
            Dim strMessageL As String = ""
            If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strMessageL) Then
                strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strMessageL
            Else
                strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
            End If

            'bug fix - remove all the fascn udf values if a user is not successfully processed
            Dim strClearError As String = ""
            If Not ClearFascnUdfs(objDb, lngExistingUserId, arrFascnUdfs, strClearError) Then
                strError &= vbCrLf & "WARNING: ClearFascnUdfs failed with error: " & strClearError & "; this user may not be able to be processed until the FASCN values are cleared manually"
            End If

            'bug fix - remove the incomplete credential for the piv card if one was created
            If fReusedPivCard Then
                Dim strDeleteCredentialError As String = ""
                If Not CertSdk.CApi.DeleteCredential(objDb.m_strSqlServerName, objDb.m_strDbName, objDb.m_strAppRolePassword, lngExistingUserId, credentialId, strDeleteCredentialError) Then
                    strError &= vbCrLf & "WARNING: DeleteCredential failed for incompletely created PIV credential with error: " & strDeleteCredentialError & "; this user may not be able to be processed until this credential is deleted manually"
                End If
            End If

            'log a message in the service log, velocity db, and the parent client form info control
            WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

            sbThread = Nothing

            DecrementThreadCount()
            Exit Sub
        End If

        'log the success message with velocity
        Dim strSuccessMessage As String = "Velocity user successfully enrolled with host user id '" & lngExistingUserId & "'"
        sbThread.AppendLine(strSuccessMessage)

        If g_fDoPamEnrollment Then
            If bPivCert Is Nothing Then
                strError = "Unable to enroll PAM credential; currently only PIV certs are supported"

                'send an error response to the client
                Dim strMessageL As String = ""
                If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strMessageL) Then
                    strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strMessageL
                Else
                    strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
                End If

                'log a message in the service log, velocity db, and the parent client form info control
                WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

                sbThread = Nothing

                DecrementThreadCount()
                Exit Sub
            End If

            sbThread.AppendLine("About to enroll AuthCert certificate as a PAM credential...")
            Dim strNewBadgeId As String = ""
            If Not EnrollPamCredential(lngExistingUserId, objDb, bPivCert, bCHUID, arrFascnUdfs, strNewBadgeId, sbThread, strError) Then
                strError = "EnrollPamCredential failed with error: " & strError

                'send an error response to the client
                Dim strMessageL As String = ""
                If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, "ERROR, " & strError, strMessageL) Then
                    strError &= vbCrLf & "SendEnrollmentForUIResponse failed with error: " & strMessageL
                Else
                    strError &= vbCrLf & "SendEnrollmentForUIResponse completed successfully"
                End If

                'log a message in the service log, velocity db, and the parent client form info control
                WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

                sbThread = Nothing

                DecrementThreadCount()
                Exit Sub
            End If

            'log the success message with velocity
            sbThread.AppendLine("Successfully enrolled PAM credential with badge id '" & strNewBadgeId & "'")
        End If

        'all actions for current user were successful
        fResponse = True

        'log sucess in velocity
        Dim strLogError As String = ""
        Dim objSuccessEvent As New CertSdk.CUIEnrollmentEvent.CRegistrationSucceededEvent("EnrollmentListener", intClientConnectionId, lngExistingUserId, credentialId)
        If Not LogEnrollmentEventToVelocity(objDb, objSuccessEvent, strLogError) Then
            strLogError = "LogEnrollmentEventToVelocity failed for client " & strClientConnectionInfo & "; " & strLogError
        End If

        'send an success response to the client
        Dim strMessage As String = ""
        If Not SendEnrollmentForUIResponse(intClientConnectionId, objPerson, statusPivCert, statusCardCert, fResponse, strSuccessMessage, strMessage) Then
            strError = "SendEnrollmentForUIResponse failed with error: " & strMessage
            If strLogError <> "" Then
                strError = strLogError & vbCrLf & strError
            End If

            'log a message in the service log, velocity db, and the parent client form info control
            WriteEnrollmentThreadAndVelocityEventError(sbThread, strError, intClientConnectionId, strClientConnectionInfo, objDb)

            sbThread = Nothing

            DecrementThreadCount()
            Exit Sub
        End If

        If strLogError <> "" Then
            sbThread.AppendLine("Error, " & strLogError)
        End If
        sbThread.AppendLine("SendEnrollmentForUIResponse completed successfully")

        WriteAllThreadInfo(sbThread)
        sbThread = Nothing

        DecrementThreadCount()
    End Sub

    Private Function ClearFascnUdfs(objDb As CDb, intUserId As Integer, arrUdfs() As AlveZa.CConfig.CFascnUDF, ByRef strError As String) As Boolean
        strError = ""

        'clear the data from the Udfs
        If arrUdfs IsNot Nothing Then
            For Each udf In arrUdfs
                udf.m_strValue = ""
            Next
        End If
        Dim sbInfo As New System.Text.StringBuilder

        'save the values to the database
        If Not SaveUDFValues(objDb, intUserId, sbInfo, arrUdfs, strError) Then
            strError = "SaveUdfValues failed with error: " & strError
            Return False
        End If

        Return True
    End Function

    Private Function EnrollPamCredential(intUserId As Integer, objDb As CDb, bAuthCert() As Byte, bChuid() As Byte, arrUdfs() As AlveZa.CConfig.CFascnUDF, ByRef strNewBadgeId As String, ByRef sbInfo As System.Text.StringBuilder, ByRef strError As String) As Boolean
        strError = ""
        strNewBadgeId = ""

        If (bAuthCert Is Nothing) = True Then
            strError = "AuthCert data is NULL"
            Return False
        End If

        If (bChuid Is Nothing) = True Then
            strError = "Chuid data is NULL"
            Return False
        End If

        If (arrUdfs Is Nothing) = True Then
            strError = "FASCN UDF data is NULL"
            Return False
        End If

        'get the udf values in increasing order and require that they have a value
        Dim arrOrderedUdfs() As AlveZa.CConfig.CFascnUDF = Nothing
        If Not AlveZa.CConfig.GetUdfsInIntegerOrder(arrUdfs, arrOrderedUdfs, strError) Then
            strError = "GetUdfsInIntegerOrder failed: " & strError
            Return False
        End If

        sbInfo.AppendLine("Current UDF values in ascending UDF number order is: " & GetFascnUdfsFieldNumbers(arrOrderedUdfs))

        'get the concatenation of the values, which is the badge id
        Dim sbBadgeId As New System.Text.StringBuilder
        For Each udfValue In arrOrderedUdfs
            If udfValue.m_strValue = "" Then
                strError = "FASCN UDF with number '" & udfValue.m_lngUdf & "' has a blank value"
                Return False
            End If

            sbBadgeId.Append(udfValue.m_strValue)
        Next
        strNewBadgeId = sbBadgeId.ToString
        sbInfo.AppendLine("FASCN BadgeId that will be passed in for the current user is '" & strNewBadgeId & "'")

        'activate the credential, which is needed for PAM
        Dim strSecurityModuleStatus As String = ""
        Dim strPivAuthCertCredentialCertStatus As String = ""
        Dim arrBadgeIds() As String = Nothing
        If Not PamSdk.CApi.CEnroller.ActivatePivCredential(bAuthCert, bChuid, strNewBadgeId, strSecurityModuleStatus, strPivAuthCertCredentialCertStatus, arrBadgeIds, strError) Then
            strError = "PamSdk.ActivatePivCredential failed: " & strError
            Return False
        End If
        sbInfo.AppendLine("Successfully activated PIV credential with security module status: '" & strSecurityModuleStatus & "' and PIV AuthCert credential status '" & strPivAuthCertCredentialCertStatus & "'; the current badge ids returned for this security module are: '" & GetBadgeIdsString(arrBadgeIds) & "'")

        'log this event in Velocity
        Dim pamEvent As New CertSdk.CPamEvent.CActivatedEvent("EnrollmentListener", intUserId, strNewBadgeId)
        Dim strVelocityError As String = ""
        If Not LogPamEventToVelocity(objDb, pamEvent, strVelocityError) Then
            sbInfo.Append("LOG ERROR: LogPamEventToVelocity failed: " & strVelocityError)
        End If

        Return True
    End Function

    Private Function GetBadgeIdsString(arrBadgeIds() As String) As String
        Dim sbBadgeIds As New System.Text.StringBuilder

        If arrBadgeIds IsNot Nothing Then
            For Each strBadgeId In arrBadgeIds
                If sbBadgeIds.ToString <> "" Then
                    sbBadgeIds.Append(",")
                End If

                sbBadgeIds.Append(strBadgeId)
            Next
        End If

        Return sbBadgeIds.ToString
    End Function
#End Region

End Class
