Imports System.Drawing
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports CertSdk
Imports PamSdk
Imports AlveZa.CConfig.CLdapPropertySet

Partial Friend Class ServiceFunctions

    ' App role password from CConfig

    ' User Defined Fields for Visitable data

#Region "Functions to support previous calls which were implemented in prior partial file of this class"
    ' Overwrites the fascn udf fields with blank values
    Private Function ClearFascnUdfs(ByVal objDb As EnrollmentDatabase, ByVal intUserId As Integer, ByVal arrUdfs() As CConfig.CFascnUDF, ByRef strError As String) As Boolean
        strError = ""

        ' Set the udf values to blanks to overwrite those for the user
        If (arrUdfs IsNot Nothing) Then
            ' The caller's UDF objects are blanked in place, so after this call their m_strValue
            ' is "" even if the save fails.
            For Each objUdf In arrUdfs
                objUdf.m_strValue = ""
            Next
        End If
        Dim sbInfo As New System.Text.StringBuilder
        ' A Nothing array is passed through unchanged, and the result depends entirely on
        ' SaveUDFValues.
        If Not SaveUDFValues(objDb, intUserId, sbInfo, arrUdfs, strError) Then
            strError = "SaveUdfValues failed with error: " & strError
            Return False
        End If
        Return True
    End Function

    ' Overwrites the uuid udf field with blank values
    Private Function ClearUuidUdf(ByVal objDb As EnrollmentDatabase, ByVal intUserId As Integer, ByVal objUdf As CConfig.CUuidUDF, ByRef strError As String) As Boolean
        strError = ""

        ' Set the udf values to blanks to overwrite those for the user
        If (objUdf IsNot Nothing) Then
            ' The caller's UUID UDF object is blanked in place. A Nothing object is still passed
            ' on to SaveUuidUDFValue.
            objUdf.m_strValue = ""
        End If

        ' Save the field to the database
        Dim sbInfo As New System.Text.StringBuilder
        If Not SaveUuidUDFValue(objDb, intUserId, sbInfo, objUdf, strError) Then
            strError = "SaveUuidUDFValue failed with error: " & strError
            Return False
        End If
        Return True
    End Function

    ' Enrolls the PIV cert with authcert data which will be put on the CRED with ActivatePivCredential
    Private Function EnrollPamCredential(ByVal intUserId As Integer,
                                          ByVal objDb As EnrollmentDatabase,
                                          ByVal bAuthCert() As Byte,
                                          ByVal arrUdfs() As CConfig.CFascnUDF,
                                          ByRef strNewBadgeId As String,
                                          ByRef sbInfo As System.Text.StringBuilder,
                                          ByRef strError As String) As Boolean
        strError = ""
        strNewBadgeId = ""

        ' Set the CHUID value which should be put on the CRED
        Dim bChuid() As Byte = Nothing

        Dim bValid = True
        ' bValid is always True here, so each of these checks fires exactly when its argument is
        ' Nothing.
        If bValid = (bAuthCert Is Nothing) Then
            strError = "AuthCert data is NULL"
            Return False
        End If
        If bValid = (bChuid Is Nothing) Then
            strError = "CHUID data is NULL"
            Return False
        End If
        If bValid = (arrUdfs Is Nothing) Then
            strError = "FASCN UDF data is NULL"
            Return False
        End If

        Dim arrUdfsOrdered() As CConfig.CFascnUDF = Nothing
        ' GetUdfsInIntegerOrder supplies the UDFs sorted by UDF number. This ordering is what the
        ' badge id layout depends on.
        If Not CConfig.GetUdfsInIntegerOrder(arrUdfs, arrUdfsOrdered, strError) Then
            strError = "GetUdfsInIntegerOrder failed: " & strError
            Return False
        End If

        ' Put as the credential id the string of all of the fields
        Dim sbAllFields As New System.Text.StringBuilder
        sbInfo.AppendLine("Current UDF values in ascending UDF number order is: " & GetFascnUdfsFieldNumbers(arrUdfsOrdered))

        ' Loop through the arrUdfs, appending each value to the sbFields
        ' 7/19/18 - put all the field numbers in the badge id string in ascending udf field order
        For Each objUdf As CConfig.CFascnUDF In arrUdfsOrdered
            ' A blank value fails the whole enrollment, because a shorter badge id would silently
            ' shift the remaining fields.
            If objUdf.m_strValue = "" Then
                strError = "FASCN UDF with number '" & objUdf.m_lngUdf & "' has a blank value"
                Return False
            End If

            sbAllFields.Append(objUdf.m_strValue)
        Next

        ' The badge id is every FASCN UDF value joined with no separator, in ascending UDF number
        ' order, not the caller's array order. For example, UDF 3 = "12" and UDF 1 = "345" give
        ' "34512".
        strNewBadgeId = sbAllFields.ToString()
        sbInfo.AppendLine("FASCN BadgeId that will be passed in for the current user is '" & strNewBadgeId & "'")

        ' Call ActivatePivCredential
        Dim strSecurityModuleStatus As String = ""
        Dim strAuthCertStatus As String = ""
        Dim arrCurrentBadgeIds As String() = Nothing
        If Not PamSdk.CApi.CEnroller.ActivatePivCredential(bAuthCert, bChuid, strNewBadgeId, strSecurityModuleStatus, strAuthCertStatus, arrCurrentBadgeIds, strError) Then
            strError = "PamSdk.ActivatePivCredential failed: " & strError
            Return False
        End If
        sbInfo.AppendLine("Successfully activated PIV credential with security module status: '" & strSecurityModuleStatus & "' and PIV AuthCert credential status '" & strAuthCertStatus & "'; the current badge ids returned for this security module are: '" & GetBadgeIdsString(arrCurrentBadgeIds) & "'")

        ' 9/11/20 - Track when a credential is enrolled in the enrollment event table
        Dim strLogError As String = ""
        ' A failure to log the activation is only noted in sbInfo; the credential stays activated
        ' and the function still returns True.
        If Not LogPamEventToVelocity(objDb, New CPamEvent.CActivatedEvent("UnattenedEnrollment", intUserId, strNewBadgeId), strLogError) Then
            sbInfo.Append("LOG ERROR: LogPamEventToVelocity failed: " & strLogError)
        End If

        Return True
    End Function

    ' Converts a string array of badgeid strings into one comma-seperated string
    Private Function GetBadgeIdsString(ByVal arrBadgeIds() As String) As String
        Dim sb As New System.Text.StringBuilder
        ' A Nothing array gives an empty string.
        If (arrBadgeIds IsNot Nothing) Then
            For Each strValue As String In arrBadgeIds
                ' The separator test looks at the text built so far, so empty entries at the start
                ' add no comma. For example, {"", "x"} gives "x", and {"a", "b"} gives "a,b".
                If sb.ToString() <> "" Then
                    sb.Append(",")
                End If
                sb.Append(strValue)
            Next
        End If
        Return sb.ToString()
    End Function

    ' Process the case of an existing badgeholder which is already in Velocity
    Private Function ProcessExistingUser(ByVal objDb As EnrollmentDatabase,
                                         intUserId As Integer,
                                         arrUdfs As CConfig.CFascnUDF(),
                                         fIsPivI As Boolean,
                                         objUuidUdf As CConfig.CUuidUDF,
                                         bmpPhoto As Bitmap,
                                         bPivCert As Byte(),
                                         bCardCert As Byte(),
                                         fPivCertValidated As Boolean,
                                         fCardCertValidated As Boolean,
                                         ByRef sbInfo As System.Text.StringBuilder,
                                         ByRef fPivCredentialCreated As Boolean,
                                         ByRef intNewCredentialId As Integer,
                                         ByRef strError As String,
                                         ByRef printedInfo As CPrintedInfo) As Boolean

        ' Save the photo data
        If bmpPhoto Is Nothing Then
            sbInfo.AppendLine("PIV photo was not found!  No photo will be updated")
        Else
            ' On an existing user a photo failure does not stop the update. The error is left in
            ' strError and the log, and processing continues.
            If Not SavePIVPhoto(objDb, intUserId, sbInfo, bmpPhoto, strError) Then
                strError = "ERROR saving PIV photo: " & strError
                MyGlobals.WriteToLog("Error saving PIV photo on user update", True)
            Else
                sbInfo.AppendLine("PIV photo successfully updated")
            End If
        End If

        ' Save the UDF field data to the users table
        If (fIsPivI = False) Then
            ' FASCN based user.  Save FASCN UDF values
            If Not SaveUDFValues(objDb, intUserId, sbInfo, arrUdfs, strError) Then
                strError = "ERROR saving FASCN UDF values: " & strError
                Return False
            End If
            sbInfo.AppendLine("FASCN UDF values successfully updated")
            MyGlobals.WriteToLog("FASCN UDF values successfully updated", True)
        Else
            ' UUID based user.  Save UUID UDF value
            If Not SaveUuidUDFValue(objDb, intUserId, sbInfo, objUuidUdf, strError) Then
                strError = "ERROR saving UUID UDF value: " & strError
                Return False
            End If
            sbInfo.AppendLine("UUID UDF value successfully updated")
            MyGlobals.WriteToLog("UUID UDF value successfully updated", True)
        End If

        ' Copy a few fields from the PIV cert into the Users Record
        Dim certPiv As X509Certificate2
        If bPivCert IsNot Nothing AndAlso bPivCert.Length > 0 Then
            certPiv = New X509Certificate2(bPivCert)
            Dim Expiration As String = certPiv.NotAfter.ToString("yyyy-MM-dd")
            ' Expiry and subject-alternative saves are best effort. A failure is logged and the
            ' function still returns True.
            If Not SaveUDFValue(objDb, intUserId, strError, m_expiryUDF, Expiration) Then
                MyGlobals.WriteToLog("Error saving UDF value for X509 Cert Expiry: " & strError, True)
            Else
                MyGlobals.WriteToLog("Successfully wrote UDF value for X509 Cert Expiry", True)
            End If

            Dim enum1 As X509ExtensionEnumerator = certPiv.Extensions.GetEnumerator()

            Do While enum1.MoveNext
                Dim ext As X509Extension = enum1.Current
                If ext.Oid.Value.CompareTo("2.5.29.17") = 0 Then
                    Dim strExtension As String = ext.Format(False)
                    Dim nStart As Integer = strExtension.IndexOf("Principal Name", StringComparison.CurrentCultureIgnoreCase)
                    If nStart >= 0 Then
                        Dim nEnd As Integer = strExtension.IndexOf("@", nStart)
                        If nEnd >= 0 Then
                            Dim nEqual As Integer = strExtension.IndexOf("=", nStart)
                            If nEqual >= 0 Then
                                ' The saved value is the text after the first "=" and before the
                                ' first "@" that follow "Principal Name". For example, "Principal
                                ' Name=abc@host" saves "abc". Failing to find any of the three
                                ' markers only logs the extension text and saves nothing.
                                Dim SubjectAlternative As String = strExtension.Substring(nEqual + 1, nEnd - (nEqual + 1))
                                If Not SaveUDFValue(objDb, intUserId, strError, m_subjectAlternativeUDF, SubjectAlternative) Then
                                    MyGlobals.WriteToLog("Could Not save UDF value for subject alternative name", True)
                                Else
                                    MyGlobals.WriteToLog("Successfully saved UDF value for Subject Alternative Name", True)
                                End If
                            Else
                                MyGlobals.WriteToLog("Could not parse SubjectAlternative from : " & ext.Format(False), True)
                            End If
                        Else
                            MyGlobals.WriteToLog("Could not parse SubjectAlternative from : " & ext.Format(False), True)
                        End If
                    Else
                        MyGlobals.WriteToLog("Could not parse SubjectAlternative from : " & ext.Format(False), True)
                    End If
                End If
            Loop
        Else
            sbInfo.AppendLine("the PIV cert is missing so we can't extract subject alternative or save the cert expiry data")
        End If

        ' The printed expiry is parsed with the current culture's date rules and stored as
        ' yyyy-MM-dd. An unparseable value is logged and skipped.
        If printedInfo IsNot Nothing Then
            Try
                Dim ExpirationDate As DateTime = DateTime.Now
                If Date.TryParse(printedInfo.m_strExpirationDate, ExpirationDate) Then
                    If Not SaveUDFValue(objDb, intUserId, strError, m_printedInfoExpiryUDF, ExpirationDate.ToString("yyyy-MM-dd")) Then
                        MyGlobals.WriteToLog("Error saving UDF value for printed info expiry date: " & strError, True)
                    Else
                        MyGlobals.WriteToLog("Successfully saved UDF value for printed info expiry date", True)
                    End If
                Else
                    MyGlobals.WriteToLog("ProcessExistingUser: Could not parse printed info date time: " & printedInfo.m_strExpirationDate, True)
                End If
            Catch ex As Exception

            End Try
        Else
            MyGlobals.WriteToLog("ProcessExistingUser: Printed Info was null", True)
        End If
        ' True means the photo-independent UDF save succeeded. Expiry, subject alternative and
        ' printed-info failures are not reflected in the result.
        Return True
    End Function

    ' Process the case of a new badgeholder which is not yet in Velocity
    Private Function ProcessNewUser(ByVal objDb As EnrollmentDatabase,
                                    intUserId As Integer,
                                    arrUdfs As CConfig.CFascnUDF(),
                                    fIsPivI As Boolean,
                                    objUuidUdf As CConfig.CUuidUDF,
                                    bmpPhoto As Bitmap,
                                    bPivCert As Byte(),
                                    bCardCert As Byte(),
                                    fPivCertValidated As Boolean,
                                    fCardCertValidated As Boolean,
                                    ByRef sbInfo As System.Text.StringBuilder,
                                    ByRef fPivCredentialCreated As Boolean,
                                    ByRef intNewCredentialId As Integer,
                                    ByRef strError As String,
                                    ByRef printedInfo As CPrintedInfo) As Boolean
        ' Outputs are reset first, so any early return reports no credential and id -1.
        strError = ""
        fPivCredentialCreated = False
        intNewCredentialId = -1

        ' Save the pivCertValidated to the database along with the PIV cert if it's present
        If bPivCert IsNot Nothing Then
            ' Orginally used enum from VelocityCertCheck used in NORNETRO to grab certEntry, just in case it will change in the future, destructed it like it is in NORNETRO to keep the same result regardless
            Dim eCertStatus As VelocityCertCheck.CertCheck.enCertStatus = 0
            Dim eLastCheckStatus As VelocityCertCheck.CertCheck.enLastCheckStatus = 0
            If fPivCertValidated Then
                eCertStatus = VelocityCertCheck.CertCheck.enCertStatus.cstValid
                eLastCheckStatus = VelocityCertCheck.CertCheck.enLastCheckStatus.lcsCurrent
            End If
            ' True marks this as the PIV cert. Unvalidated certs are stored with status values of
            ' 0 rather than cstValid and lcsCurrent.
            If Not objDb.SaveAuthCertToUserCertificates(True, bPivCert, intUserId, strError, fPivCertValidated, eCertStatus, eLastCheckStatus) Then
                strError = "ERROR, SaveAuthCertToUserCertificates failed for PIV cert with error: " & strError
                Return False
            End If
            sbInfo.AppendLine("PIV AuthCert data successfully saved to UserCertificates")
        End If
        If bCardCert IsNot Nothing Then
            ' Orginally used enum from VelocityCertCheck used in NORNETRO to grab certEntry, just in case it will change in the future, destructed it like it is in NORNETRO to keep the same result regardless
            Dim eCertStatus As VelocityCertCheck.CertCheck.enCertStatus = 0
            Dim eLastCheckStatus As VelocityCertCheck.CertCheck.enLastCheckStatus = 0
            If fCardCertValidated Then
                eCertStatus = VelocityCertCheck.CertCheck.enCertStatus.cstValid
                eLastCheckStatus = VelocityCertCheck.CertCheck.enLastCheckStatus.lcsCurrent
            End If
            ' False marks this as the CARD cert. The same status rule applies as for the PIV cert.
            If Not objDb.SaveAuthCertToUserCertificates(False, bCardCert, intUserId, strError, fCardCertValidated, eCertStatus, eLastCheckStatus) Then
                strError = "ERROR, SaveAuthCertToUserCertificates failed for CARD cert with error: " & strError
                Return False
            End If
            sbInfo.AppendLine("CARD AuthCert data successfully saved to UserCertificates")
        End If

        ' Save the photo data
        If bmpPhoto Is Nothing Then
            sbInfo.AppendLine("PIV photo was not found!  No photo will be saved")
        Else
            ' Unlike ProcessExistingUser, a photo failure aborts a new enrollment. Certificates
            ' saved above are not removed by this function.
            If Not SavePIVPhoto(objDb, intUserId, sbInfo, bmpPhoto, strError) Then
                strError = "ERROR saving PIV photo: " & strError
                Return False
            End If
            sbInfo.AppendLine("PIV photo successfully saved")
        End If

        ' Save the UDF field data to the users table
        If (fIsPivI = False) Then
            ' FASCN based user.  Save FASCN UDF values
            If Not SaveUDFValues(objDb, intUserId, sbInfo, arrUdfs, strError) Then
                strError = "ERROR saving FASCN UDF values: " & strError
                Return False
            End If
            sbInfo.AppendLine("FASCN UDF values successfully saved")
        Else
            ' UUID based user.  Save UUID UDF value
            If Not SaveUuidUDFValue(objDb, intUserId, sbInfo, objUuidUdf, strError) Then
                strError = "ERROR saving UUID UDF value: " & strError
                Return False
            End If
            sbInfo.AppendLine("UUID UDF value successfully saved")
        End If

        ' Copy a few fields from the PIV cert into the Users Record
        Dim certPiv As X509Certificate2
        If bPivCert IsNot Nothing AndAlso bPivCert.Length > 0 Then
            certPiv = New X509Certificate2(bPivCert)
            Dim Expiration As String = certPiv.NotAfter.ToString("yyyy-MM-dd")
            ' Expiry and subject-alternative saves are best effort. A failure is logged and
            ' processing continues to credential creation.
            If Not SaveUDFValue(objDb, intUserId, strError, m_expiryUDF, Expiration) Then
                MyGlobals.WriteToLog("Error saving UDF value for X509 Cert Expiry: " & strError, True)
            Else
                MyGlobals.WriteToLog("Successfully wrote UDF value for X509 Cert Expiry", True)
            End If

            Dim enum1 As X509ExtensionEnumerator = certPiv.Extensions.GetEnumerator()

            Do While enum1.MoveNext
                Dim ext As X509Extension = enum1.Current
                If ext.Oid.Value.CompareTo("2.5.29.17") = 0 Then
                    Dim strExtension As String = ext.Format(False)
                    Dim nStart As Integer = strExtension.IndexOf("Principal Name", StringComparison.CurrentCultureIgnoreCase)
                    If nStart >= 0 Then
                        Dim nEnd As Integer = strExtension.IndexOf("@", nStart)
                        If nEnd >= 0 Then
                            Dim nEqual As Integer = strExtension.IndexOf("=", nStart)
                            If nEqual >= 0 Then
                                ' The saved value is the text after the first "=" and before the
                                ' first "@" that follow "Principal Name". For example, "Principal
                                ' Name=abc@host" saves "abc". Failing to find any of the three
                                ' markers only logs the extension text and saves nothing.
                                Dim SubjectAlternative As String = strExtension.Substring(nEqual + 1, nEnd - (nEqual + 1))
                                If Not SaveUDFValue(objDb, intUserId, strError, m_subjectAlternativeUDF, SubjectAlternative) Then
                                    MyGlobals.WriteToLog("Could Not save UDF value for subject alternative name", True)
                                Else
                                    MyGlobals.WriteToLog("Successfully saved UDF value for Subject Alternative Name", True)
                                End If
                            Else
                                MyGlobals.WriteToLog("Could not parse SubjectAlternative from : " & ext.Format(False), True)
                            End If
                        Else
                            MyGlobals.WriteToLog("Could not parse SubjectAlternative from : " & ext.Format(False), True)
                        End If
                    Else
                        MyGlobals.WriteToLog("Could not parse SubjectAlternative from : " & ext.Format(False), True)
                    End If
                End If
            Loop
        Else
            sbInfo.AppendLine("the PIV cert is missing so we can't extract subject alternative or save the cert expiry data")
        End If

        If printedInfo IsNot Nothing Then
            Try
                Dim ExpirationDate As DateTime = DateTime.Now
                ' The printed expiry is parsed with the current culture's date rules and stored as
                ' yyyy-MM-dd. An unparseable value is logged and skipped.
                If Date.TryParse(printedInfo.m_strExpirationDate, ExpirationDate) Then
                    If Not SaveUDFValue(objDb, intUserId, strError, m_printedInfoExpiryUDF, ExpirationDate.ToString("yyyy-MM-dd")) Then
                        MyGlobals.WriteToLog("Error saving UDF value for printed info expiry date: " & strError, True)
                    Else
                        MyGlobals.WriteToLog("Successfully saved UDF value for printed info expiry date", True)
                    End If
                Else
                    MyGlobals.WriteToLog("ProcessExistingUser: Could not parse printed info date time: " & printedInfo.m_strExpirationDate, True)
                End If
            Catch ex As Exception

            End Try
        Else
            MyGlobals.WriteToLog("ProcessExistingUser: Printed Info was null", True)
        End If

        ' Create the credential which has what we want on vpivstoragemain
        If MyGlobals.g_fCreateCredentials Then

            ' For now there always is a badge id which can be created
            Dim iNewCredentialId As Integer = 0
            ' FASCN users get a PIV credential and UUID users get a PIV-I credential, matching the
            ' UDF branch above.
            If fIsPivI = False Then
                If Not CreatePivCredential(objDb, intUserId, sbInfo, iNewCredentialId, strError) Then
                    strError = "ERROR creating PIV credential: " & strError
                    Return False
                End If
                sbInfo.AppendLine("PIV credential successfully created with id: '" & iNewCredentialId & "'")
            Else
                If Not CreatePivICredential(objDb, intUserId, sbInfo, iNewCredentialId, strError) Then
                    strError = "ERROR creating PIV-I credential: " & strError
                    Return False
                End If
                sbInfo.AppendLine("PIV-I credential successfully created with id: '" & iNewCredentialId & "'")
            End If
            ' The output flags are set only after the credential call succeeds. When
            ' g_fCreateCredentials is off they stay False and -1.
            fPivCredentialCreated = True
            intNewCredentialId = iNewCredentialId
        End If
        Return True
    End Function

    ' Called to update the currently existing cert data for an existing user
    Private Function UpdateExistingUserCerts(ByVal objDb As EnrollmentDatabase,
                                             intUserId As Integer,
                                             bPivCert As Byte(),
                                             bCardCert As Byte(),
                                             fPivCertValidated As Boolean,
                                             fCardCertValidated As Boolean,
                                             ByRef sbInfo As System.Text.StringBuilder,
                                             ByRef strError As String,
                                             ByRef fPivWasUpdated As Boolean,
                                             ByRef fCardWasUpdated As Boolean) As Boolean
        strError = ""
        fPivWasUpdated = False
        fCardWasUpdated = False

        ' At least one certificate is required. Either one alone is accepted and the missing one
        ' is left untouched.
        If (bPivCert Is Nothing And bCardCert Is Nothing) Then
            strError = "ERROR, PIV cert and Card cert data are both null"
            Return False
        End If

        ' Deal with the possibly new PIV cert data
        If (bPivCert Is Nothing) Then
            sbInfo.AppendLine("PIV cert data is NULL; this cert data won't be updated")
        Else
            ' Check if the pivCert exists in the users current cert data
            Dim fCurrentPivCertExists As Boolean = False
            Dim strPivHash As String = ""
            ' The existence check decides between overwriting the stored cert and inserting a new
            ' record. Both paths set fPivWasUpdated.
            If Not objDb.CheckForUserAuthCert(True, bPivCert, intUserId, fCurrentPivCertExists, strPivHash, strError) Then
                strError = "ERROR, CheckForUserAuthCert failed for PIV cert with error: " & strError
                Return False
            End If
            If (fCurrentPivCertExists) Then
                sbInfo.AppendLine("PIV cert data was found with hash '" & strPivHash & "'!  About to overwrite previous cert data...")

                ' Overwrite the cert data
                ' Orginally used enum from VelocityCertCheck used in NORNETRO to grab certEntry, just in case it will change in the future, destructed it like it is in NORNETRO to keep the same result regardless
                Dim eCertStatus As VelocityCertCheck.CertCheck.enCertStatus = 0
                Dim eLastCheckStatus As VelocityCertCheck.CertCheck.enLastCheckStatus = 0
                If fPivCertValidated Then
                    eCertStatus = VelocityCertCheck.CertCheck.enCertStatus.cstValid
                    eLastCheckStatus = VelocityCertCheck.CertCheck.enLastCheckStatus.lcsCurrent
                End If
                Dim nRecordsUpdated As Integer = 0
                ' Validated certs are written as cstValid/lcsCurrent. Otherwise 0 is written for
                ' both statuses.
                If Not objDb.UpdateUserAuthCert(True, bPivCert, intUserId, eCertStatus, eLastCheckStatus, nRecordsUpdated, strError) Then
                    strError = "ERROR, UpdateUserAuthCert failed for PIV cert with error: " & strError
                    Return False
                End If
                fPivWasUpdated = True
                sbInfo.AppendLine(nRecordsUpdated & " records were updated when updating cert!")
                ' Continue normal handling to update a cert for a user
            Else
                sbInfo.AppendLine("PIV cert data was NOT found for current cert data!  About to insert new cert...")

                ' This cert data is not yet there, try to save it as a new record
                ' Orginally used enum from VelocityCertCheck used in NORNETRO to grab certEntry, just in case it will change in the future, destructed it like it is in NORNETRO to keep the same result regardless
                Dim eCertStatus As VelocityCertCheck.CertCheck.enCertStatus = 0
                Dim eLastCheckStatus As VelocityCertCheck.CertCheck.enLastCheckStatus = 0
                If fPivCertValidated Then
                    eCertStatus = VelocityCertCheck.CertCheck.enCertStatus.cstValid
                    eLastCheckStatus = VelocityCertCheck.CertCheck.enLastCheckStatus.lcsCurrent
                End If
                If Not objDb.SaveAuthCertToUserCertificates(True, bPivCert, intUserId, strError, fPivCertValidated, eCertStatus, eLastCheckStatus) Then
                    strError = "ERROR, SaveAuthCertToUserCertificates failed for PIV cert with error: " & strError
                    Return False
                End If
                fPivWasUpdated = True
                sbInfo.AppendLine("PIV Auth Cert data successfully saved to UserCertificates")
            End If
        End If

        ' Deal with the possibly new CARD cert data
        If (bCardCert Is Nothing) Then
            sbInfo.AppendLine("CARD cert data is NULL; this cert data won't be updated")
        Else
            ' Check if the cardCert exists in the users current cert data
            Dim fCurrentCardCertExists As Boolean = False
            Dim strCardHash As String = ""
            ' The CARD cert is handled after the PIV cert. A CARD failure returns False even
            ' though the PIV cert may already have been written and fPivWasUpdated set.
            If Not objDb.CheckForUserAuthCert(False, bCardCert, intUserId, fCurrentCardCertExists, strCardHash, strError) Then
                strError = "ERROR, CheckForUserAuthCert failed for CARD cert with error: " & strError
                Return False
            End If
            If (fCurrentCardCertExists) Then
                sbInfo.AppendLine("CARD cert data was found with hash '" & strCardHash & "'!  About to overwrite previous cert data...")

                ' Overwrite the cert data
                ' Orginally used enum from VelocityCertCheck used in NORNETRO to grab certEntry, just in case it will change in the future, destructed it like it is in NORNETRO to keep the same result regardless
                Dim eCertStatus As VelocityCertCheck.CertCheck.enCertStatus = 0
                Dim eLastCheckStatus As VelocityCertCheck.CertCheck.enLastCheckStatus = 0
                If fCardCertValidated Then
                    eCertStatus = VelocityCertCheck.CertCheck.enCertStatus.cstValid
                    eLastCheckStatus = VelocityCertCheck.CertCheck.enLastCheckStatus.lcsCurrent
                End If
                Dim nRecordsUpdated As Integer = 0
                ' False selects the CARD cert in the same update call used for PIV.
                If Not objDb.UpdateUserAuthCert(False, bCardCert, intUserId, eCertStatus, eLastCheckStatus, nRecordsUpdated, strError) Then
                    strError = "ERROR, UpdateUserAuthCert failed for CARD cert with error: " & strError
                    Return False
                End If
                fCardWasUpdated = True
                sbInfo.AppendLine(nRecordsUpdated & " records were updated when updating cert!")
                ' Continue normal handling to update a cert for a user
            Else
                sbInfo.AppendLine("CARD cert data was NOT found for current cert data!  About to insert new cert...")

                ' This cert data is not yet there, try to save it as a new record
                ' Orginally used enum from VelocityCertCheck used in NORNETRO to grab certEntry, just in case it will change in the future, destructed it like it is in NORNETRO to keep the same result regardless
                Dim eCertStatus As VelocityCertCheck.CertCheck.enCertStatus = 0
                Dim eLastCheckStatus As VelocityCertCheck.CertCheck.enLastCheckStatus = 0
                If fCardCertValidated Then
                    eCertStatus = VelocityCertCheck.CertCheck.enCertStatus.cstValid
                    eLastCheckStatus = VelocityCertCheck.CertCheck.enLastCheckStatus.lcsCurrent
                End If
                If Not objDb.SaveAuthCertToUserCertificates(False, bCardCert, intUserId, strError, fCardCertValidated, eCertStatus, eLastCheckStatus) Then
                    strError = "ERROR, SaveAuthCertToUserCertificates failed for CARD cert with error: " & strError
                    Return False
                End If
                fCardWasUpdated = True
                sbInfo.AppendLine("CARD Auth Cert data successfully saved to UserCertificates")
            End If
        End If

        Return True
    End Function
#End Region

    ' 8/14/18 - Added logging functions for the enrollment error and success events
    Private Function LogEnrollmentErrorToVelocity(ByVal objDb As EnrollmentDatabase, ByVal objEvent As CUnattendedEnrollmentEvent.CRegistrationFailedEvent, ByRef strError As String) As Boolean
        ' Each typed wrapper only narrows the event type. All enrollment events share one logging
        ' path.
        Return LogEnrollmentEventToVelocity(objDb, objEvent, strError)
    End Function

    ' RegItem 2176 - dalrivex specific errors
    Private Function LogDalrivexEnrollmentErrorToVelocity(ByVal objDb As EnrollmentDatabase, ByVal objEvent As CUnattendedEnrollmentEvent.CDalrivexRegistrationFailedEvent, ByRef strError As String) As Boolean
        Return LogEnrollmentEventToVelocity(objDb, objEvent, strError)
    End Function

    ''' <summary>
    ''' This is an overload on the event type. The DALRIVEX variant below is chosen when a
    ''' CProcessedDalrivexAlreadyRegisteredUserEvent is passed.
    ''' </summary>
    Private Function LogExistingUserFoundToVelocity(ByVal objDb As EnrollmentDatabase, ByVal objEvent As CUnattendedEnrollmentEvent.CProcessedAlreadyRegisteredUserEvent, ByRef strError As String) As Boolean
        Return LogEnrollmentEventToVelocity(objDb, objEvent, strError)
    End Function

    ' RegItem 2176 - dalrivex specific errors
    Private Function LogExistingUserFoundToVelocity(ByVal objDb As EnrollmentDatabase, ByVal objEvent As CUnattendedEnrollmentEvent.CProcessedDalrivexAlreadyRegisteredUserEvent, ByRef strError As String) As Boolean
        Return LogEnrollmentEventToVelocity(objDb, objEvent, strError)
    End Function

    ''' <summary>
    ''' This is an overload on the event type. The DALRIVEX variant below is chosen when a
    ''' CDalrivexRegistrationSucceededEvent is passed.
    ''' </summary>
    Private Function LogUserRegisteredToVelocity(ByVal objDb As EnrollmentDatabase, ByVal objEvent As CUnattendedEnrollmentEvent.CRegistrationSucceededEvent, ByRef strError As String) As Boolean
        Return LogEnrollmentEventToVelocity(objDb, objEvent, strError)
    End Function

    ' RegItem 2176 - dalrivex specific errors
    Private Function LogUserRegisteredToVelocity(ByVal objDb As EnrollmentDatabase, ByVal objEvent As CUnattendedEnrollmentEvent.CDalrivexRegistrationSucceededEvent, ByRef strError As String) As Boolean
        Return LogEnrollmentEventToVelocity(objDb, objEvent, strError)
    End Function

    Private Function LogEnrollmentEventToVelocity(ByVal objDb As EnrollmentDatabase, ByVal objEvent As CUnattendedEnrollmentEvent, ByRef strError As String) As Boolean
        strError = ""
        ' A missing database object is reported as a failure rather than an exception.
        If objDb Is Nothing Then
            strError = "Velocity data not found"
            Return False
        End If
        ' Events are written with the connection details held on objDb, not with
        ' m_strAppRolePassword.
        If (Not CUnattendedEnrollmentEvent.LogEvent(objEvent, objDb.m_strSqlServerName, objDb.m_strDbName, objDb.m_strAppRolePassword, strError)) Then
            strError = "LogEvent failed with error: " & strError
            Return False
        End If
        Return True
    End Function

    ' 12/18/19 - added table for cert chceck events with similar logic for enrollment event logging
    Private Function LogCertCheckEventToVelocity(ByVal objDb As EnrollmentDatabase, ByVal objEvent As CCertCheckEvent, ByRef strError As String) As Boolean
        strError = ""
        If objDb Is Nothing Then
            strError = "Velocity data not found"
            Return False
        End If
        ' Cert-check events use the same connection details as enrollment events but are written
        ' through CCertCheckEvent.
        If (Not CCertCheckEvent.LogEvent(objEvent, objDb.m_strSqlServerName, objDb.m_strDbName, objDb.m_strAppRolePassword, strError)) Then
            strError = "LogEvent failed with error: " & strError
            Return False
        End If
        Return True
    End Function

    Private Function LogCheckCertErrorToVelocity(ByVal objDb As EnrollmentDatabase, ByVal objEvent As CCertCheckEvent.CCertCheckErrorEvent, ByRef strError As String) As Boolean
        Return LogCertCheckEventToVelocity(objDb, objEvent, strError)
    End Function

    Private Function LogValidCertFoundToVelocity(ByVal objDb As EnrollmentDatabase, ByVal objEvent As CCertCheckEvent.CValidCertEvent, ByRef strError As String) As Boolean
        Return LogCertCheckEventToVelocity(objDb, objEvent, strError)
    End Function

    Private Function LogInvalidCertFailedToVelocity(ByVal objDb As EnrollmentDatabase, ByVal objEvent As CCertCheckEvent.CInvalidCertEvent, ByRef strError As String) As Boolean
        Return LogCertCheckEventToVelocity(objDb, objEvent, strError)
    End Function


    ' 9/11/20 - Add routine to log the pam events
    Private Function LogPamEventToVelocity(ByVal objDb As EnrollmentDatabase, ByVal objEvent As CPamEvent, ByRef strError As String) As Boolean
        strError = ""
        If objDb Is Nothing Then
            strError = "Velocity data not found"
            Return False
        End If
        ' PAM events use the same connection details and are written through CPamEvent.
        If (Not CPamEvent.LogEvent(objEvent, objDb.m_strSqlServerName, objDb.m_strDbName, objDb.m_strAppRolePassword, strError)) Then
            strError = "LogEvent failed with error: " & strError
            Return False
        End If
        Return True
    End Function


    ' 3/12/18 - Add support for checking all of the current door groups against a list of door groups
    ' to all door groups on the source id.
    Private Function GetCopyDoorGroupIds(ByVal arrOrigIds() As Long, ByVal arrOrigNames() As String,
                                         ByVal arrIgnoreIds() As Long,
                                         ByRef arrNewIds() As Long,
                                         ByRef arrNewNames() As String,
                                         ByRef arrIgnoredIds() As Long,
                                         ByRef strError As String) As Boolean
        strError = ""
        ' Outputs stay Nothing, not empty arrays, when there is nothing to copy or nothing is
        ' ignored. Callers must handle Nothing.
        arrNewIds = Nothing
        arrNewNames = Nothing
        arrIgnoredIds = Nothing

        ' Declare a collection to gather the group ids not in the ignore list
        Dim colNewIds As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection()
        Dim colNewNames As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection()
        Dim colIgnoredIds As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection()

        ' If arrOrigIds is null then there is nothing to copy
        If arrOrigIds Is Nothing Then
        Else
            ' Sanity check that we have the same number of ids and names
            If arrOrigNames Is Nothing Then
                ' Ids and names are matched by index, so both arrays must have the same length.
                strError = "orig names for door groups are blank, while orig ids for door groups have length: " & arrOrigIds.Length & "; both counts must be the same"
                Return False
            ElseIf (arrOrigIds.Length <> arrOrigNames.Length) Then
                strError = "orig ids for door groups have count: " & arrOrigIds.Length & ", while orig names for door groups have count: " & arrOrigNames.Length & "; both counts must be the same"
                Return False
            End If

            ' Loop throught converting the arrIgnoreIds to a hash table with true for quick lookup
            Dim hashIgnore As Hashtable = New Hashtable()
            If (arrIgnoreIds IsNot Nothing) Then
                For Each lngValue In arrIgnoreIds
                    ' Duplicate ignore ids are collapsed. Duplicate ids in arrOrigIds are kept and
                    ' copied or ignored once per occurrence.
                    If (Not hashIgnore.ContainsKey(lngValue)) Then
                        hashIgnore.Add(lngValue, lngValue)
                    End If
                Next
            End If

            ' Loop through the ids/names of each of the orig values; add into the arrays those orig ids and names not in the hash table
            For i = 0 To arrOrigIds.Length - 1
                Dim lngDoorGroupId As Long = arrOrigIds(i)
                Dim strDoorGroupName As String = arrOrigNames(i)
                If Not hashIgnore.Contains(lngDoorGroupId) Then
                    colNewIds.Add(lngDoorGroupId)
                    colNewNames.Add(strDoorGroupName)
                Else
                    colIgnoredIds.Add(lngDoorGroupId)
                End If
            Next

            ' Build out the arrNewIds and arrNewNames from the indexed arrays if available
            If colNewIds.Count > 0 Then
                ReDim arrNewIds(colNewIds.Count - 1)
                ReDim arrNewNames(colNewIds.Count - 1)
                ' VB Collection indexes start at 1, hence the i - 1 when filling the zero-based
                ' arrays.
                For i = 1 To colNewIds.Count
                    arrNewIds(i - 1) = colNewIds(i)
                    arrNewNames(i - 1) = colNewNames(i)
                Next
            End If
            If colIgnoredIds.Count > 0 Then
                ReDim arrIgnoredIds(colIgnoredIds.Count - 1)
                For i = 1 To colIgnoredIds.Count
                    arrIgnoredIds(i - 1) = colIgnoredIds(i)
                Next
            End If
        End If

        ' Return true that we retrieved the new values and completed normally
        Return True
    End Function

    Private Function GetDoorGroupInfo(ByVal arrIds() As Long, ByVal arrNames() As String) As String
        Dim sb As New System.Text.StringBuilder
        ' Either array Nothing, or lengths that differ, yields an empty string.
        If (arrIds IsNot Nothing) And (arrNames IsNot Nothing) Then
            ' Confirm the lengths match
            If arrIds.Length <> arrNames.Length Then
            Else
                For i = 0 To arrIds.Length - 1
                    ' Append a separator if this is not the first entry
                    If i <> 0 Then
                        sb.Append("; ")
                    End If

                    ' Append the door group info
                    sb.Append("Name=" & arrNames(i) & ",Id=" & arrIds(i))
                Next
            End If
        End If
        Return sb.ToString()
    End Function

    Private Function AddUser(ByVal objDb As EnrollmentDatabase, ByVal strFirstName As String, ByVal strLastName As String, ByRef intNewId As Integer, ByRef strError As String) As Boolean
        strError = ""
        ' intNewId is -1 unless CertSdk.CApi.AddUser sets it.
        intNewId = -1

        ' Add the user through the CertSdk API
        If Not CertSdk.CApi.AddUser(objDb.m_strSqlServerName, objDb.m_strDbName, objDb.m_strAppRolePassword, strFirstName, strLastName, intNewId, strError) Then
            strError = "AddUser failed with error: " & strError
            Return False
        End If

        Return True
    End Function

End Class
