Imports VelocityDbApi
Imports System.Data.SqlClient
Imports VelocityCertCheck
Imports AlveZa
Imports CertSdk

Partial Friend Class ServiceFunctions

    'NOTE: we will know if an existing user is being SQA'ed for a updated enrollment
    'if the bExistingUser=True AND intUserIdToUpdate > 0
    'Otherwise we assume it is a new user enrollment.

    'The Plug and Play credentials will be created first w/o any certificates.
    '  Plug and Play is not affected.
    'The PIV cert data will be saved and if it was successfully validated then the
    '  user will be setup in CCM/Workflow.
    '  Note - even if the PIV cert data is not validated they are still able to login to the workstation
    '    with their plug and play badge so that function is not impacted by the status of PIV cert validity.
    '  Failed PIV cert validation will clear a global flag indicating primary auth cert was validated or not.
    '  So if the PIV cert is not setup in CCM/Workflow yet and tries to login with it they will get denied
    '    because the IsCertValid flag will be false.
    'CARD cert data is optional; maybe they have an external PAM configured that is used to authenticate
    '  against so we don't need to call CARDDetected or deal with other processing.
    '  If they DO NOT have an external PAM configured and have cert data then it will be used
    '    for CARDDetected processing like they are currently using.
    '  If we have both PIV and CARD Auth Cert we will validate both - even though CARD Auth Cert
    '    may not be used for login until implementation is changed to use that instead of current CARD code;
    '  But if CARD Auth Cert is here and can't be validated we can disallow enrollment then.
    'The only solion to the CARD auth cert data would be to either get it removed or to also use
    '  it to login to PIV PAM once we convert over to using that for card login instead of current card login.


    'Process a new user
    Private Function ProcessNewUser(objDb As CDb,
                                    intUserId As Integer,
                                    arrUdfs As CConfig.CFascnUDF(),
                                    arrOtherUdfs As CApi.CUdfValue(),
                                    fIsPivI As Boolean,
                                    objUuidUdf As CConfig.CUuidUDF,
                                    bPhoto As Byte(),
                                    bPivCert As Byte(),
                                    bCardCert As Byte(),
                                    fPivCertValidated As Boolean,
                                    fCardCertValidated As Boolean,
                                    intCredentialTemplateId As Integer,
                                    intPivICredentialTemplateId As Integer,
                                    ByRef sbInfo As System.Text.StringBuilder,
                                    ByRef fPivCredentialCreated As Boolean,
                                    ByRef intNewPivCredentialId As Integer,
                                    ByRef strError As String) As Boolean

        ' Steps run in a fixed order (certs, photo, identifier UDFs, other UDFs, credential) and
        ' stop at the first failure. Nothing here undoes earlier steps, so a False return can
        ' leave certs or the photo already saved for intUserId.
        strError = ""
        fPivCredentialCreated = False
        ' Stays -1 with fPivCredentialCreated False whenever no credential is created, including
        ' when the template id is unset and the function still succeeds.
        intNewPivCredentialId = -1

        'Save primary auth cert - does not generate error if no bCert value is passed
        '  intUserId MUST be > 0 though or will save under -1 id

        If bPivCert Is Nothing And bCardCert Is Nothing Then
            strError = "PIV Cert data and Card Cert data are both NULL"
            Return False
        End If

        If bPivCert IsNot Nothing Then

            Dim enCertStatus As CertCheck.enCertStatus = 0
            Dim enLastCheckStatus As CertCheck.enLastCheckStatus = 0
            ' A cert that failed validation is still saved, but both statuses stay at the enum's
            ' zero value instead of the valid ones. The validated flag is passed alongside.
            If fPivCertValidated = True Then
                enCertStatus = CertCheck.enCertStatus.EnrollListener_ValidEnrollmentCert
                enLastCheckStatus = CertCheck.enLastCheckStatus.Valid
            End If

            'Private credentials do not save cert data - so we will add it to the UserCertificates table as a value
            'intUserId should not be allowed to be unprovisioned and thus is a numeric value > 0
            If Not objDb.SaveAuthCertToUserCertificates(True, bPivCert, intUserId, strError, fPivCertValidated, enCertStatus, enLastCheckStatus) Then
                strError = "ERROR, SaveAuthCertToUserCertificates failed for PIV cert with error: " & strError
                Return False
            Else
                sbInfo.AppendLine("PIV Auth Cert data successfully saved to UserCertificates")
            End If

        End If

        If bCardCert IsNot Nothing Then

            Dim enCertStatus As CertCheck.enCertStatus = 0
            Dim enLastCheckStatus As CertCheck.enLastCheckStatus = 0
            If fCardCertValidated = True Then
                enCertStatus = CertCheck.enCertStatus.EnrollListener_ValidEnrollmentCert
                enLastCheckStatus = CertCheck.enLastCheckStatus.Valid
            End If

            'Private credentials do not save cert data - so we will add it to the UserCertificates table as a value
            'intUserId should not be allowed to be unprovisioned and thus is a numeric value > 0
            If Not objDb.SaveAuthCertToUserCertificates(False, bCardCert, intUserId, strError, fCardCertValidated, enCertStatus, enLastCheckStatus) Then
                strError = "ERROR, SaveAuthCertToUserCertificates failed for CARD cert with error: " & strError
                Return False
            Else
                sbInfo.AppendLine("CARD Auth Cert data successfully saved to UserCertificates")
            End If

        End If

        'Save Enrollment photo to primary photo
        If bPhoto Is Nothing Then
            sbInfo.AppendLine("Enrollment user photo is NULL!  No photo will be saved")
        Else
            If Not SaveEnrollmentUserPhoto(objDb, intUserId, sbInfo, bPhoto, strError) Then
                strError = "ERROR, SaveEnrollmentUserPhoto failed: " & strError
                Return False
            Else
                sbInfo.AppendLine("User photo successfully saved")
            End If
        End If

        'Save UDF values for this user
        'Note if something needs to remove the FASCI/UUID values then this should handle it correctly
        'NOTE - if the passed in udf values are both "" then they must have already been previously saved/provisioned
        '  yet still for some reason need to be saved/updated - this is only true if NO Certs were found
        '  But whether found or not the hash would still need to be saved I think...
        If Not fIsPivI Then
            'Save the FASCN udfs only
            If Not SaveUDFValues(objDb, intUserId, sbInfo, arrUdfs, strError) Then
                strError = "ERROR saving FASCN UDF values: " & strError
                Return False
            Else
                sbInfo.AppendLine("FASCN UDF values successfully saved")
            End If
        Else
            'Save the UUID udf only
            If Not SaveUuidUDFValue(objDb, intUserId, sbInfo, objUuidUdf, strError) Then
                strError = "ERROR saving UUID UDF value: " & strError
                Return False
            Else
                sbInfo.AppendLine("UUID UDF value successfully saved")
            End If
        End If

        'Save the remaining UDFs (not associated with FASCI/UUID)
        Dim strNonString As String = ""
        ' strNonString only labels the log and error text; it does not change what is saved.
        If Not fIsPivI Then
            'So the FASCN string was not created from the primary PIV cert
            strNonString = "non-FASCN "
        Else
            'So the UUID string was not created from the primary PIV cert
            strNonString = "non-UUID "
        End If

        ' Nothing here means no extra PersonInfo fields were found. It is logged, not treated as
        ' an error.
        If arrOtherUdfs Is Nothing Then
            sbInfo.AppendLine("No " & strNonString & "UDF values have been set!")
        Else
            If Not SaveSdkUDFValues(objDb, intUserId, sbInfo, arrOtherUdfs, strError) Then
                strError = "ERROR saving " & strNonString & "UDF values: " & strError
                Return False
            Else
                sbInfo.AppendLine(strNonString & "UDF values successfully saved")
            End If
        End If

        'Create a user credential for this user - user template
        Dim intCredentialId As Integer
        Dim intCredentialTemplateIdToUse As Integer
        ' fIsPivI picks both the identifier UDFs and the template: the FASCN UDFs with
        ' intCredentialTemplateId, or the UUID UDF with intPivICredentialTemplateId. arrUdfs is
        ' ignored for PIV-I and objUuidUdf is ignored otherwise.
        If Not fIsPivI Then
            'Create FASCI/UUID style credential
            intCredentialTemplateIdToUse = intCredentialTemplateId
        Else
            'Create UUID style user credential
            intCredentialTemplateIdToUse = intPivICredentialTemplateId
        End If

        ' A template id of zero or less skips credential creation but still returns True. Callers
        ' must check fPivCredentialCreated, not just the return value.
        If intCredentialTemplateIdToUse <= 0 Then
            sbInfo.AppendLine("credential template id '" & intCredentialTemplateIdToUse & "' is not set!  (Must be >0); no credential will be saved")
        Else
            If Not CreatePivCredential(intCredentialTemplateIdToUse, objDb, intUserId, sbInfo, intCredentialId, strError) Then
                strError = "ERROR creating user credential: " & strError
                Return False
            Else
                sbInfo.AppendLine("User credential successfully created with id: '" & intCredentialId & "'")
                fPivCredentialCreated = True
                intNewPivCredentialId = intCredentialId
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Brings an enrolled user's stored certs in line with the certs just received. Each non-null
    ''' cert is looked up for this user. A match is overwritten with the new status; otherwise the
    ''' cert is inserted as in ProcessNewUser. At least one cert must be present.
    ''' </summary>
    Private Function UpdateExistingUserCerts(objDb As CDb,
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

        If bPivCert Is Nothing And bCardCert Is Nothing Then
            strError = "ERROR, PIV cert and Card cert data are both null"
            Return False
        End If

        If bPivCert Is Nothing Then
            sbInfo.AppendLine("PIV cert data is NULL; this cert data won't be updated")
        Else
            'Check if user already has this cert - if so then find record and overwrite it
            Dim fCertFound As Boolean
            Dim strPriImageHashFound As String = ""

            ' The first argument selects PIV (True) or CARD (False), as the error text shows. The
            ' lookup uses the cert bytes and the user id, and fCertFound decides between update
            ' and insert.
            If Not objDb.CheckForUserAuthCert(True, bPivCert, intUserId, fCertFound, strPriImageHashFound, strError) Then
                strError = "ERROR, CheckForUserAuthCert failed for PIV cert with error: " & strError
                Return False
            Else
                If fCertFound = True Then
                    sbInfo.AppendLine("PIV cert data was found with hash '" & strPriImageHashFound & "'!  About to overwrite previous cert data...")
                    ' Status is recomputed from the new validation result. A cert stored earlier
                    ' as valid that now fails validation is overwritten without the Valid status.
                    Dim enCertStatus As CertCheck.enCertStatus = 0
                    Dim enLastCheckStatus As CertCheck.enLastCheckStatus = 0
                    If fPivCertValidated = True Then
                        enCertStatus = CertCheck.enCertStatus.EnrollListener_ValidEnrollmentCert
                        enLastCheckStatus = CertCheck.enLastCheckStatus.Valid
                    End If
                    Dim intRecordsUpdated As Integer
                    If Not objDb.UpdateUserAuthCert(True, bPivCert, intUserId, enCertStatus, enLastCheckStatus, intRecordsUpdated, strError) Then
                        strError = "ERROR, UpdateUserAuthCert failed for PIV cert with error: " & strError
                        Return False
                    Else
                        ' Set whatever intRecordsUpdated is, zero included; the count is only
                        ' logged.
                        fPivWasUpdated = True
                        sbInfo.AppendLine(intRecordsUpdated & " records were updated when updating cert!")
                    End If
                Else
                    sbInfo.AppendLine("PIV cert data was NOT found for current cert data!  About to insert new cert...")
                    'No previous cert was found - so add it to the table using default values
                    Dim enCertStatus As CertCheck.enCertStatus = 0
                    Dim enLastCheckStatus As CertCheck.enLastCheckStatus = 0
                    If fPivCertValidated = True Then
                        enCertStatus = CertCheck.enCertStatus.EnrollListener_ValidEnrollmentCert
                        enLastCheckStatus = CertCheck.enLastCheckStatus.Valid
                    End If
                    If Not objDb.SaveAuthCertToUserCertificates(True, bPivCert, intUserId, strError, fPivCertValidated, enCertStatus, enLastCheckStatus) Then
                        strError = "ERROR, SaveAuthCertToUserCertificates failed for PIV cert with error: " & strError
                        Return False
                    Else
                        fPivWasUpdated = True
                        sbInfo.AppendLine("PIV Auth Cert data successfully saved to UserCertificates")
                    End If
                End If
            End If
        End If

        ' The CARD cert is handled only after the PIV cert succeeded. If the CARD step fails,
        ' False is returned while fPivWasUpdated may already be True, and the PIV change stays
        ' saved.
        If bCardCert Is Nothing Then
            sbInfo.AppendLine("CARD cert data is NULL; this cert data won't be updated")
        Else
            'Check if user already has this cert - if so then find record and overwrite it
            Dim fCertFound As Boolean
            Dim strPriImageHashFound As String = ""

            If Not objDb.CheckForUserAuthCert(False, bCardCert, intUserId, fCertFound, strPriImageHashFound, strError) Then
                strError = "ERROR, CheckForUserAuthCert failed for CARD cert with error: " & strError
                Return False
            Else
                If fCertFound = True Then
                    sbInfo.AppendLine("CARD cert data was found with hash '" & strPriImageHashFound & "'!  About to overwrite previous cert data...")
                    Dim enCertStatus As CertCheck.enCertStatus = 0
                    Dim enLastCheckStatus As CertCheck.enLastCheckStatus = 0
                    If fCardCertValidated = True Then
                        enCertStatus = CertCheck.enCertStatus.EnrollListener_ValidEnrollmentCert
                        enLastCheckStatus = CertCheck.enLastCheckStatus.Valid
                    End If
                    Dim intRecordsUpdated As Integer
                    If Not objDb.UpdateUserAuthCert(False, bCardCert, intUserId, enCertStatus, enLastCheckStatus, intRecordsUpdated, strError) Then
                        strError = "ERROR, UpdateUserAuthCert failed for CARD cert with error: " & strError
                        Return False
                    Else
                        fCardWasUpdated = True
                        sbInfo.AppendLine(intRecordsUpdated & " records were updated when updating cert!")
                    End If
                Else
                    sbInfo.AppendLine("CARD cert data was NOT found for current cert data!  About to insert new cert...")
                    'No previous cert was found - so add it to the table using default values
                    Dim enCertStatus As CertCheck.enCertStatus = 0
                    Dim enLastCheckStatus As CertCheck.enLastCheckStatus = 0
                    If fCardCertValidated = True Then
                        enCertStatus = CertCheck.enCertStatus.EnrollListener_ValidEnrollmentCert
                        enLastCheckStatus = CertCheck.enLastCheckStatus.Valid
                    End If
                    If Not objDb.SaveAuthCertToUserCertificates(False, bCardCert, intUserId, strError, fCardCertValidated, enCertStatus, enLastCheckStatus) Then
                        strError = "ERROR, SaveAuthCertToUserCertificates failed for CARD cert with error: " & strError
                        Return False
                    Else
                        fCardWasUpdated = True
                        sbInfo.AppendLine("CARD Auth Cert data successfully saved to UserCertificates")
                    End If
                End If
            End If
        End If

        Return True

    End Function

    'Save user FASCI/UUID values
    Private Function SaveUDFValues(objDb As CDb,
                                  intUserId As Integer,
                                  sbInfo As System.Text.StringBuilder,
                                  arrUdfs As CConfig.CFascnUDF(),
                                  ByRef strError As String) As Boolean

        strError = ""

        Dim arrSdkUdfs As CApi.CUdfValue() = Nothing
        If Not GetSdkUdfs(arrUdfs, arrSdkUdfs, strError) Then
            strError = "GetSdkUdfs failed: " & strError
            Return False
        End If

        ' GetSdkUdfs returns True with Nothing for a Nothing input. This turns that case into a
        ' failure, so an empty FASCN set is never accepted as saved.
        If arrSdkUdfs Is Nothing Then
            strError = "No udf values found"
            Return False
        End If

        ' The values are logged before the write, so a failed save still shows what was attempted.
        sbInfo.Append("About to save the following UDF values for person id = '" & intUserId & "': ")
        For Each udf In arrSdkUdfs
            sbInfo.Append("UDF Number='" & udf.m_intUdf & "', Value='" & udf.m_strValue & "'; ")
        Next
        sbInfo.AppendLine("")

        With objDb
            If Not CApi.SaveUdfValues(.m_strSqlServerName, .m_strDbName, .m_strAppRolePassword,
                                      intUserId, arrSdkUdfs, strError) Then
                strError = "SaveUDFValues failed: " & strError
                Return False
            End If
        End With

        Return True

    End Function

    Private Function SaveUuidUDFValue(objDb As CDb,
                                  intUserId As Integer,
                                  sbInfo As System.Text.StringBuilder,
                                  objUuidUdf As CConfig.CUuidUDF,
                                  ByRef strError As String) As Boolean

        strError = ""

        Dim arrSdkUdfs As CApi.CUdfValue() = Nothing
        If Not GetSdkUdf(objUuidUdf, arrSdkUdfs, strError) Then
            strError = "GetSdkUdfs failed: " & strError
            Return False
        End If

        ' Same rule as the FASCN path: GetSdkUdf leaves the array as Nothing when objUuidUdf is
        ' Nothing.
        If arrSdkUdfs Is Nothing Then
            strError = "No udf values found"
            Return False
        End If

        sbInfo.Append("About to save the following UDF values for person id = '" & intUserId & "': ")
        For Each udf In arrSdkUdfs
            sbInfo.Append("UDF Number='" & udf.m_intUdf & "', Value='" & udf.m_strValue & "'; ")
        Next
        sbInfo.AppendLine("")

        With objDb
            If Not CApi.SaveUdfValues(.m_strSqlServerName, .m_strDbName, .m_strAppRolePassword,
                                      intUserId, arrSdkUdfs, strError) Then
                strError = "SaveUDFValues failed: " & strError
                Return False
            End If
        End With

        Return True

    End Function

    Private Function SaveSdkUDFValues(objDb As CDb,
                                  intUserId As Integer,
                                  sbInfo As System.Text.StringBuilder,
                                  arrUdfs As CApi.CUdfValue(),
                                  ByRef strError As String) As Boolean

        strError = ""

        If arrUdfs Is Nothing Then
            strError = "No udf values found"
            Return False
        End If

        sbInfo.Append("About to save the following UDF values for person id = '" & intUserId & "': ")
        For Each udf In arrUdfs
            sbInfo.Append("UDF Number='" & udf.m_intUdf & "', Value='" & udf.m_strValue & "'; ")
        Next
        sbInfo.AppendLine("")

        With objDb
            If Not CApi.SaveUdfValues(.m_strSqlServerName, .m_strDbName, .m_strAppRolePassword,
                                      intUserId, arrUdfs, strError) Then
                strError = "SaveUDFValues failed: " & strError
                Return False
            End If
        End With

        Return True

    End Function

    Private Function GetSdkUdfs(arrUdfs As CConfig.CFascnUDF(),
                                ByRef arrNewUdfs As CApi.CUdfValue(),
                                ByRef strError As String) As Boolean

        strError = ""
        arrNewUdfs = Nothing

        If arrUdfs Is Nothing Then
            Return True
        End If

        Dim intUdf As Integer
        ' One CUdfValue per configured entry, in the same order; three entries give indices 0 to
        ' 2.
        ReDim arrNewUdfs(arrUdfs.Length - 1)
        For i = 0 To arrUdfs.Length - 1
            With arrUdfs(i)

                'Convert the long udf number to int
                If Not MyFunctions.GetInt(.m_lngUdf, intUdf) Then
                    strError = "Error converting long udf number '" & .m_lngUdf & "' to integer value"
                    Return False
                End If

                arrNewUdfs(i) = New CApi.CUdfValue(intUdf, .m_strValue)

            End With
        Next

        Return True

    End Function

    Private Function GetSdkUdf(objUdf As CConfig.CUuidUDF,
                                ByRef arrNewUdfs As CApi.CUdfValue(),
                                ByRef strError As String) As Boolean

        strError = ""
        Dim i As Integer
        Dim intUdf As Integer

        If objUdf IsNot Nothing Then
            ReDim arrNewUdfs(0)
            With objUdf
                'Convert the long udf number to int
                If Not MyFunctions.GetInt(.m_lngUdf, intUdf) Then
                    strError = "Error converting long udf number '" & .m_lngUdf & "' to integer value"
                    Return False
                End If

                ' i is never assigned, so this always fills the single slot made by the ReDim
                ' above.
                arrNewUdfs(i) = New CApi.CUdfValue(intUdf, .m_strValue)
            End With

        End If

        Return True

    End Function

    Private Function CreatePivCredential(intCredentialTemplateId As Integer,
                                         objDb As CDb,
                                         intUserId As Integer,
                                         sbInfo As System.Text.StringBuilder,
                                         ByRef intCredentialId As Integer,
                                         ByRef strError As String) As Boolean

        strError = ""
        ' Stays -1 if CreateCredentialFromTemplate fails. This method serves both the FASCN and
        ' the PIV-I template.
        intCredentialId = -1

        sbInfo.AppendLine("About to call CreateCredentialFromTemplate for user id: '" & intUserId & "' and template id: '" & intCredentialTemplateId & "'")

        With objDb
            If Not CApi.CreateCredentialFromTemplate(.m_strSqlServerName,
                                                     .m_strDbName,
                                                     .m_strAppRolePassword,
                                                     intUserId,
                                                     intCredentialTemplateId,
                                                     intCredentialId,
                                                     strError) Then
                strError = "CreateCredentialFromTemplate failed: " & strError
                Return False
            End If
        End With

        Return True

    End Function

    Private Function SaveEnrollmentUserPhoto(objDb As CDb,
                                  intUserId As Integer,
                                  sbInfo As System.Text.StringBuilder,
                                  bPhoto As Byte(),
                                  ByRef strError As String) As Boolean

        strError = ""
        Dim fPreviousImageExists As Boolean
        Dim strError2 As String
        Dim lngImageId As Long

        ' ProcessNewUser already checks for Nothing; this check keeps Nothing from reaching
        ' SavePrimaryPhoto when called from elsewhere.
        If bPhoto Is Nothing Then
            strError = "No photo data found"
            Return False
        End If

        sbInfo.AppendLine("About to save user photo to primary photo for user id: '" & intUserId & "'")

        strError2 = ""
        ' Saving replaces any existing primary photo. lngImageId is logged only when an earlier
        ' photo existed.
        If Not objDb.SavePrimaryPhoto(intUserId, bPhoto, fPreviousImageExists, lngImageId, strError2) Then
            strError = "SavePrimaryPhoto failed with error: " & strError2
            Return False
        End If

        If fPreviousImageExists Then
            sbInfo.AppendLine("A previous primary image existed with id: '" & lngImageId & "' and was overwritten")
        End If

        Return True

    End Function

    Public Function GetBitmapData(img As System.Drawing.Image,
                                  ByRef bData As Byte(),
                                  ByRef strError As String) As Boolean

        strError = ""
        bData = Nothing

        Dim dlgData As IO.MemoryStream
        Dim ex As Exception

        If img Is Nothing Then
            strError = "Image data is NULL"
            Return False
        End If

        dlgData = New IO.MemoryStream
        Try
            ' Re-encodes to JPEG whatever the source format. An encoder exception returns False
            ' with bData still Nothing.
            img.Save(dlgData, System.Drawing.Imaging.ImageFormat.Jpeg)
            bData = dlgData.ToArray()
            dlgData = Nothing
        Catch ex
            strError = "Exception saving image to binary data: " & ex.Message
            Return False
        End Try

        If bData Is Nothing Then
            strError = "NULL byte data saved from GetBuffer"
            Return False
        End If

        Return True

    End Function

    Private Function SaveNewUser(objDb As CDb, strFirstName As String, strLastName As String, ByRef sbInfo As System.Text.StringBuilder, ByRef intNewId As Integer, ByRef strError As String) As Boolean

        strError = ""
        ' Stays -1 until AddUser succeeds. ProcessNewUser needs this id to be greater than 0, or
        ' its saves go under -1.
        intNewId = -1

        With objDb
            If Not CApi.AddUser(.m_strSqlServerName, .m_strDbName, .m_strAppRolePassword, strFirstName, strLastName, intNewId, strError) Then
                strError = "AddUser failed with error: " & strError
                Return False
            End If
        End With

        sbInfo.AppendLine("New velocity user created with id '" & intNewId & "'")

        Return True

    End Function

    'Return the fields which should be set to fascn udfs
    Private Function GetFascnUdfsFieldNumbers(arrUdfs As CConfig.CFascnUDF()) As String

        If arrUdfs Is Nothing Then
            Return ""
        End If

        ' Produces "name=UDF#number" pairs joined by ", ". Two entries with numbers 10 and 11 give
        ' "X=UDF#10, Y=UDF#11", where X and Y are their field names.
        Dim sbValue As New System.Text.StringBuilder
        For Each udf In arrUdfs
            If sbValue.ToString <> "" Then
                sbValue.Append(", ")
            End If
            sbValue.Append(udf.FieldName & "=UDF#" & udf.m_lngUdf)
        Next

        Return sbValue.ToString

    End Function

    'Return the fields which should be set to uuid udf
    Private Function GetUuidUdfFieldNumber(objUdf As CConfig.CUuidUDF) As String

        If objUdf Is Nothing Then
            Return ""
        End If

        ' For m_lngUdf 12 this gives "UUID=UDF#12".
        Return "UUID=UDF#" & objUdf.m_lngUdf

    End Function

    Private Function LoadPersonFascnData(objPerson As EnrollListener.IPersonInfo,
                                         arrFascnUdfs As CConfig.CFascnUDF(),
                                         ByRef arrOtherUdfs As CApi.CUdfValue(),
                                         ByRef strAllFascnInfo As String,
                                         ByRef strAllOtherUdfInfo As String,
                                         ByRef strError As String) As Boolean

        strAllFascnInfo = ""
        strAllOtherUdfInfo = ""
        strError = ""

        If objPerson Is Nothing Then
            strError = "EnrollListener.IPersonInfo is NULL"
            Return False
        End If

        If arrFascnUdfs Is Nothing Then
            strError = "Fascn UDF data is NULL"
            Return False
        End If

        arrOtherUdfs = Nothing

        Dim uv As CApi.CUdfValue

        'Collection to hold usable udf values for this user which
        '  is being imported from data in the passed in PersonInfo object
        Dim colHtUdfs As New Hashtable

        ' Checked before any values are copied, so an invalid configuration fails before
        ' arrFascnUdfs is touched.
        If Not ValidFascnUdfsFound(arrFascnUdfs, strError) Then
            strError = "ValidFascnUdfsFound failed with error: " & strError
            Return False
        End If

        'Set the proper FASCN field values from PersonInfo

        Dim sbInfo As New System.Text.StringBuilder
        ' The nine FASCN fields in fixed order. Each Case pairs the enum value with the PersonInfo
        ' property it is read from. A new field needs a new Case and a higher loop bound.
        For i = 1 To 9
            Dim obj As EnrollListener.IUserDefinedField = Nothing
            Dim eField As CConfig.enFascnFields = Nothing

            'Get the proper enum field and field name
            Select Case i
                Case 1
                    eField = CConfig.enFascnFields.ffAgencyCode
                    obj = objPerson.Agency
                Case 2
                    eField = CConfig.enFascnFields.ffSystemCode
                    obj = objPerson.SystemCode
                Case 3
                    eField = CConfig.enFascnFields.ffCredentialNumber
                    obj = objPerson.CredentialNo
                Case 4
                    eField = CConfig.enFascnFields.ffCredentialSeries
                    obj = objPerson.CS
                Case 5
                    eField = CConfig.enFascnFields.ffCredentialCode
                    obj = objPerson.ICI
                Case 6
                    eField = CConfig.enFascnFields.ffPersonId
                    obj = objPerson.PI
                Case 7
                    eField = CConfig.enFascnFields.ffOrgCategory
                    obj = objPerson.OC
                Case 8
                    eField = CConfig.enFascnFields.ffOrgId
                    obj = objPerson.OI
                Case 9
                    eField = CConfig.enFascnFields.ffPersonOrgAssoc
                    obj = objPerson.POA
            End Select

            'Copy data from PersonInfo into UDF value
            Dim strValue As String = obj.Value

            'Now put that into the appropriate udf value as well
            For Each udf In arrFascnUdfs
                ' Every configured entry for this field receives the value. Entries whose field is
                ' not among the nine get nothing from this loop.
                If udf.m_eField = eField Then
                    udf.m_strValue = strValue
                    'Add the udf to the list of those found in the PersonInfo object
                    colHtUdfs(obj) = obj
                End If
            Next

            If sbInfo.ToString <> "" Then
                sbInfo.Append(", ")
            End If
            sbInfo.Append(CConfig.CFascnUDF.GetFieldName(eField) & "='" & strValue & "'")

        Next

        ' Lists all nine fields for logging, even those no configured UDF uses.
        strAllFascnInfo = sbInfo.ToString
        sbInfo = Nothing

        'Now set any other udf values that were found in the personinfo
        sbInfo = New System.Text.StringBuilder
        Dim arrIUDFs() As EnrollListener.IUserDefinedField = Nothing
        Dim arrStrUdfNames() As String = Nothing

        Dim colIUdfs As New Collection
        Dim colStrUdfNames As New Collection

        Dim objIUDF As EnrollListener.IUserDefinedField
        Dim strUdfName As String

        If GetPersonInfoUserDefinedFields(objPerson, arrIUDFs, arrStrUdfNames) Then
            For i = 0 To arrIUDFs.Length - 1
                objIUDF = arrIUDFs(i)
                strUdfName = arrStrUdfNames(i)
                'Only add this value if the udf was not previously handled above
                If Not colHtUdfs.ContainsKey(objIUDF) Then
                    colIUdfs.Add(objIUDF)
                    colStrUdfNames.Add(strUdfName)
                End If
            Next
        End If

        ' When no field is left, arrOtherUdfs stays Nothing and strAllOtherUdfInfo stays "".
        ' ProcessNewUser treats that as having no extra values, not as an error.
        If colIUdfs.Count > 0 Then
            ReDim arrOtherUdfs(colIUdfs.Count - 1)
            ' Collection is 1-based while the array is 0-based: item i lands at index i-1. Three
            ' kept fields fill arrOtherUdfs(0) to arrOtherUdfs(2).
            For i = 1 To colIUdfs.Count
                Dim objBadgeUDF As EnrollListener.IUserDefinedField = colIUdfs(i)
                Dim strFieldName As String = colStrUdfNames(i)
                ' CInt throws instead of returning False when FieldNo can't be converted to
                ' Integer, unlike the GetInt check used for configured UDF numbers.
                uv = New CApi.CUdfValue(CInt(objBadgeUDF.FieldNo), objBadgeUDF.Value)
                arrOtherUdfs(i - 1) = uv
                If sbInfo.ToString <> "" Then
                    sbInfo.Append(", ")
                End If
                sbInfo.Append("PersonInfo field '" & strFieldName & "' has UDF #" & CInt(objBadgeUDF.FieldNo) & " with value '" & objBadgeUDF.Value & "'")
            Next
            strAllOtherUdfInfo = sbInfo.ToString
        End If
        sbInfo = Nothing

        Return True

    End Function

    Private Function LoadPersonUuidData(objPerson As EnrollListener.IPersonInfo,
                                        objUuidUdf As CConfig.CUuidUDF,
                                         ByRef arrOtherUdfs As CApi.CUdfValue(),
                                         ByRef strAllOtherUdfInfo As String,
                                         ByRef strError As String) As Boolean

        strAllOtherUdfInfo = ""
        strError = ""

        If objPerson Is Nothing Then
            strError = "EnrollListener.IPersonInfo is NULL"
            Return False
        End If

        ' VB string equality treats Nothing as "", so a missing GUID is rejected here too.
        If objPerson.GUID = "" Then
            strError = "IPersonInfo.GUID value is blank"
            Return False
        End If

        If objUuidUdf Is Nothing Then
            strError = "UUID UDF data is NULL"
            Return False
        End If

        arrOtherUdfs = Nothing

        'Validate that a valid uuid UDF object is found
        If Not ValidUuidUdfFound(objUuidUdf, strError) Then
            strError = "ValidUuidUdfFound failed with error: " & strError
            Return False
        End If

        'Set the UUID UDF value
        Dim bData As Byte()

        'Convert the text back to bytes
        bData = Nothing
        Try
            ' GUID arrives as Base64 text. A string that is not valid Base64 throws
            ' FormatException, which is caught below and returned as an error. A 16-byte value is
            ' 24 Base64 characters, the last two being "=" padding.
            bData = Convert.FromBase64String(objPerson.GUID)
        Catch ex As Exception
            strError = "Exception converting GUID from Base64 string: " & ex.Message
            Return False
        End Try
        If bData Is Nothing Then
            strError = "Converting GUID from Base64 string returned NULL value"
            Return False
        End If

        ' The stored UDF value is the hex form of the decoded bytes, not the Base64 text that was
        ' received.
        objUuidUdf.m_strValue = CConfig.GetHexString(bData)
        bData = Nothing

        'Now set any other udf values that were found in the personinfo
        Dim sbInfo = New System.Text.StringBuilder
        Dim arrIUDFs() As EnrollListener.IUserDefinedField = Nothing
        Dim arrStrUdfNames() As String = Nothing

        Dim colIUdfs As New Collection
        Dim colStrUdfNames As New Collection

        Dim objIUDF As EnrollListener.IUserDefinedField
        Dim strUdfName As String

        If GetPersonInfoUserDefinedFields(objPerson, arrIUDFs, arrStrUdfNames) Then
            For i = 0 To arrIUDFs.Length - 1
                objIUDF = arrIUDFs(i)
                strUdfName = arrStrUdfNames(i)
                ' No filtering here, unlike the FASCN path. The UUID value comes from GUID, not
                ' from a user-defined field, so every field returned is passed on as a non-UUID
                ' UDF.
                colIUdfs.Add(objIUDF)
                colStrUdfNames.Add(strUdfName)
            Next
        End If

        If colIUdfs.Count > 0 Then
            ReDim arrOtherUdfs(colIUdfs.Count - 1)
            For i = 1 To colIUdfs.Count
                Dim objBadgeUDF As EnrollListener.IUserDefinedField = colIUdfs(i)
                Dim strFieldName As String = colStrUdfNames(i)
                Dim uv = New CApi.CUdfValue(CInt(objBadgeUDF.FieldNo), objBadgeUDF.Value)
                arrOtherUdfs(i - 1) = uv
                If sbInfo.ToString <> "" Then
                    sbInfo.Append(", ")
                End If
                sbInfo.Append("PersonInfo field '" & strFieldName & "' has UDF #" & CInt(objBadgeUDF.FieldNo) & " with value '" & objBadgeUDF.Value & "'")
            Next
            strAllOtherUdfInfo = sbInfo.ToString
        End If
        sbInfo = Nothing

        Return True

    End Function

End Class
