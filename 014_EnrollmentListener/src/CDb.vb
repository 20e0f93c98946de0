Imports VelocityCertCheck.CertCheck
Imports VelocityCertCheck
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports AlveZa.NORNETRO_Crpyt.clsCrypt

Class CDb
    ''' <summary>
    ''' This is the table SaveAuthCertToPSGTable writes, but that method spells the name out, so
    ''' change both together.
    ''' </summary>
    Public Const AUTH_CERT_TABLE = "PSGUserCredentialCertificates"

    Private m_strConn As String = ""
    Public m_strAppRole As String = ""
    Public m_strAppRolePassword As String = ""
    Public m_strDbName As String = ""
    Public m_strSqlServerName As String = ""

    ''' <summary>
    ''' strConn is used by the query helpers and the certificate writes. strDbName and
    ''' strSqlServerName build the separate connection in GetConnString, and strDbName also prefixes
    ''' table names as db..table.
    ''' </summary>
    Public Sub New(ByVal strConn As String, ByVal strAppRole As String, ByVal strAppRolePassword As String, ByVal strDbName As String, ByVal strSqlServerName As String)
        m_strConn = strConn
        m_strAppRole = strAppRole
        m_strAppRolePassword = strAppRolePassword
        m_strDbName = strDbName
        m_strSqlServerName = strSqlServerName
    End Sub

    Public Function GetConnString() As String

        ' Pooling=False: connections from this string are not reused, so the application role
        ' that SavePrimaryPhoto sets with sp_setAppRole ends when the connection closes.
        Dim strConnString = "Server=" & Me.m_strSqlServerName & ";Database=" & Me.m_strDbName & ";Trusted_Connection=yes" &
                   ";Connect Timeout=15;Pooling=False"
        Return strConnString
    End Function

    '-------------------------------------------------------------
    ' Function:  CheckUserWithUDFValues
    ' Description: Determine if a user exists in the database, based on FASCN contents.  Data query 
    '              returns the FASCN from the user record and a related row in UserDefinedFields
    '              that matches a set of index/value pairs.  The related UDF table row can be on the left (preferred),
    '              but must in all cases refer to the same UDF field number (which is dynamic)
    ' Inputs:    array of FASCN/UUID to UDF index pairs
    ' Outputs:   returns TRUE if data query succeeded; False if data query failed, check returned error.
    '            strName has both the first+last name found, or defaults to "(none)" if both are not set.
    Public Function CheckUserWithUDFValues(ByVal arrUdfs() As AlveZa.CConfig.CFascnUDF,
                                           ByRef fFound As Boolean,
                                           ByRef intPersonId As Integer,
                                           ByRef strName As String,
                                           ByRef strDbError As String) As Boolean

        strDbError = ""
        fFound = False
        intPersonId = -1
        strName = ""

        Dim strSqlFrom As New System.Text.StringBuilder       'partial SQL - LEFT JOIN clauses for UDF tables
        Dim strSqlWhere As New System.Text.StringBuilder      'partial SQL - WHERE clauses to match udf values

        If arrUdfs Is Nothing Then
            strDbError = "FASCN data is required"
            Return False
        End If

        'build SQL statement from index/value pairs
        For i As Int64 = 0 To arrUdfs.Length - 1
            Dim oneudf As AlveZa.CConfig.CFascnUDF = arrUdfs(i)
            Dim strUdfName = "udf" & CStr(i)
            ' Each pair gets its own alias (udf0, udf1, ...) joined on its own FieldNo, and the
            ' WHERE terms are ANDed, so a user matches only if every pair matches. The WHERE tests
            ' the joined value, so a user lacking any of these fields is excluded, as with an
            ' inner join. Example: two pairs give "udf0.value=... AND udf1.value=...".
            strSqlFrom.Append("LEFT JOIN " & m_strDbName & "..UserDefinedFields " & strUdfName & " ON (" & strUdfName & ".UserID=u.HostUserId AND " & strUdfName & ".FieldNo=" & CStr(oneudf.m_lngUdf) & ")")
            ' " AND " goes before every term except the first, so the clause never starts with a
            ' connector.
            If (i <> 0) Then
                strSqlWhere.Append(" AND ")
            End If
            strSqlWhere.Append(strUdfName & ".value=" & SqlForString(oneudf.m_strValue))
        Next i

        'new SQL statement
        Dim strSql = "SELECT u.HostUserId, u.FirstName, u.LastName FROM " & m_strDbName & "..Users u " & strSqlFrom.ToString() & " WHERE " & strSqlWhere.ToString()
        strSqlFrom = Nothing
        strSqlWhere = Nothing

        Dim dtsSelect As DataSet

        ' Resume Next turns an exception from the query into Err. The check must come right after
        ' the call, and On Error GoTo 0 restores normal throwing for the rest of the method.
        On Error Resume Next                 ' variable cannot be instantiated if table doesn't exist; check for error. 
        dtsSelect = GetOleDbDataSet(strSql, m_strConn, Me.m_strAppRole, Me.m_strAppRolePassword)
        If (Err.Number <> 0) Then
            strDbError = "Error connecting to database; #" & CStr(Err.Number) & ", " & Err.Description
            Return False
        End If
        On Error GoTo 0

        Dim row As DataRow = Nothing

        ' Only the first row is used. If several users hold the same values, which one is returned
        ' depends on the order the rows come back.
        If (GetFirstRow(dtsSelect, row)) Then
            Dim tmpId As Integer
            ' fFound is set only when HostUserId reads as an integer. Otherwise the call still
            ' returns True, with fFound False and intPersonId -1.
            If (GetIntDBValue(row, "HostUserId", tmpId)) Then
                intPersonId = tmpId
                ' Trim drops the joining space when one name is empty. With both names empty,
                ' strName is "".
                strName = Trim(GetDBValue(row, "FirstName") & " " & GetDBValue(row, "LastName"))
                fFound = True
            End If
        End If

        row = Nothing
        dtsSelect = Nothing
        ' True means the query ran, not that a user was found; fFound tells which.
        Return True
    End Function

    '-------------------------------------------------------------
    ' Function:  CheckUserWithUuidUDFValue
    ' Description: Determine if a user exists in the database, based on a UDF value.  Data query 
    '              returns a user record whose UDF field number (dynamic) and value (configurable)
    '              can be found in the database.  
    ' Inputs:    An object with the following attributes:
    '              udfField - database key to uniquely identify the UUID/UDF column
    '              udfValue - UUID value to match
    ' Outputs:   returns TRUE if data query succeeded; False if data query failed, check returned error.
    '            strName has both the first+last name found, or defaults to "(none)" if both are not set.
    Public Function CheckUserWithUuidUDFValue(ByVal objUdf As AlveZa.CConfig.CUuidUDF,
                                              ByRef fFound As Boolean,
                                              ByRef intPersonId As Integer,
                                              ByRef strName As String,
                                              ByRef strDbError As String) As Boolean

        strDbError = ""
        fFound = False
        intPersonId = -1
        strName = ""

        Dim strSqlFrom As New System.Text.StringBuilder       'partial SQL - LEFT JOIN clauses for UDF tables
        Dim strSqlWhere As New System.Text.StringBuilder      'partial SQL - WHERE clauses to match udf values

        If (objUdf Is Nothing) Then
            strDbError = "UUID data is required"
            Return False
        End If

        Dim strUdfName = "udf1"
        ' This is the same join and match as CheckUserWithUDFValues for a single field, so a user
        ' without that field is excluded.
        strSqlFrom.Append("LEFT JOIN " & m_strDbName & "..UserDefinedFields " & strUdfName & " ON (" & strUdfName & ".UserID=u.HostUserId AND " & strUdfName & ".FieldNo=" & CStr(objUdf.m_lngUdf) & ")")
        strSqlWhere.Append(strUdfName & ".value=" & SqlForString(objUdf.m_strValue))

        'new SQL statement
        Dim strSql = "SELECT u.HostUserId, u.FirstName, u.LastName FROM " & m_strDbName & "..Users u " & strSqlFrom.ToString() & " WHERE " & strSqlWhere.ToString()
        strSqlFrom = Nothing
        strSqlWhere = Nothing

        Dim dtsSelect As DataSet

        On Error Resume Next                 ' variable cannot be instantiated if table doesn't exist; check for error. 
        dtsSelect = GetOleDbDataSet(strSql, m_strConn, Me.m_strAppRole, Me.m_strAppRolePassword)
        If (Err.Number <> 0) Then
            strDbError = "Error connecting to database; #" & CStr(Err.Number) & ", " & Err.Description
            Return False
        End If
        On Error GoTo 0

        Dim row As DataRow = Nothing

        ' As above, only the first matching row is used, and True means the query ran, so check
        ' fFound.
        If (GetFirstRow(dtsSelect, row)) Then
            Dim tmpId As Integer
            If (GetIntDBValue(row, "HostUserId", tmpId)) Then
                intPersonId = tmpId
                strName = Trim(GetDBValue(row, "FirstName") & " " & GetDBValue(row, "LastName"))
                fFound = True
            End If
        End If

        row = Nothing
        dtsSelect = Nothing
        Return True
    End Function

    '-------------------------------------------------------------
    ' Function:  SaveAuthCertToUserCertificates
    ' Description: Insert or update the PIV/CAC Authentication Cert to UserCertificates
    ' Inputs:    fPivCert - Flag to specify PIV Authentication Cert or CAC Authentication Cert
    '            bAuthCert - binary data of the Cert
    '            lngUserId - UserId from users table
    ' Outputs:   return true if function succeeded, if false then error was set in strDBError
    Public Function SaveAuthCertToUserCertificates(ByVal fPivCert As Boolean,
                                                   ByVal bAuthCert As Byte(),
                                                   ByVal lngUserId As Long,
                                                   ByRef strDbError As String,
                                                   Optional ByVal fCertValidated As Boolean = False,
                                                   Optional ByVal eCertStatus As CertCheck.enCertStatus = CertCheck.enCertStatus.eCertStatusUnknown,
                                                   Optional ByVal eCheckStatus As CertCheck.enLastCheckStatus = CertCheck.enLastCheckStatus.eLastCheckStatus_OK) As Boolean

        strDbError = ""
        Dim strCertType As String
        ' These CertificateType strings are repeated in UpdateUserAuthCert and
        ' CheckForUserAuthCert. All three must stay identical, or rows saved here will not be
        ' found there.
        If (fPivCert) Then
            strCertType = "PIVAuthenticationCert"
        Else
            strCertType = "CardAuthenticationCert"
        End If

        Dim fInsert As Boolean = True
        ' One row per user and certificate type is assumed. Any existing row turns the save into
        ' an UPDATE, which rewrites every row with that pair.
        Dim strSql = "SELECT Count(*) FROM " & m_strDbName & "..UserCertificates WHERE HostUserId=" & CStr(lngUserId) & " AND CertificateType=" & SqlForString(strCertType)
        Dim dtsCount As DataSet = Nothing
        Try
            dtsCount = GetOleDbDataSet(strSql, m_strConn, Me.m_strAppRole, Me.m_strAppRolePassword)
        Catch ex As Exception
            strDbError = "Error selecting count: " & ex.Message
            Return False
        End Try

        Dim countData As Int64
        ' If the count cannot be read, fInsert stays True and an INSERT is attempted.
        If (GetFirstValue(dtsCount, countData)) Then
            If (countData > 0) Then fInsert = False
        End If
        dtsCount = Nothing

        If (bAuthCert Is Nothing) Then
            strDbError = "cert data is NULL"
            Return False
        End If

        Dim strCertHash = ""
        ' The stored SHA-256 is what UpdateUserAuthCert and CheckForUserAuthCert match on, so it
        ' must always be written together with the bytes it was computed from.
        If (GetSha256Hash(bAuthCert, strCertHash, strDbError) = False) Then
            strDbError = "GetSha256Hash failed: " & strDbError
            Return False
        End If

        If (Not fCertValidated) Then
            'form query with the @Certificate parameter - standard practice, xsite-compatible.
            If (fInsert) Then
                strSql = "INSERT INTO " & m_strDbName & "..UserCertificates (HostUserId,CertificateType,Certificate,SHA256) VALUES (" & CStr(lngUserId) & "," & SqlForString(strCertType) & ",@Certificate," & SqlForString(strCertHash) & ")"
            Else
                ' Replacing an unchecked certificate clears CertStatus, LastCheckDate and
                ' LastCheckStatus, so results for the previous certificate are not kept against
                ' the new one.
                strSql = "UPDATE " & m_strDbName & "..UserCertificates SET Certificate=@Certificate, SHA256=" & SqlForString(strCertHash) & ", CertStatus=NULL, LastCheckDate=NULL, " & "LastCheckStatus=NULL WHERE " & "HostUserId=" & lngUserId & " AND CertificateType=" & SqlForString(strCertType)
            End If
        Else
            'form query with the @Certificate parameter - standard practice, xsite-compatible.
            Dim strCertStatusDbValue = GetCertStatusDbValue(eCertStatus)
            Dim strLastCheckStatusDbValue = GetLastCheckStatusDbValue(eCheckStatus)

            If (fInsert) Then
                ' A validated save stamps LastCheckDate with the database server's GetDate(), not
                ' this machine's clock.
                strSql = "INSERT INTO " & m_strDbName & "..UserCertificates (HostUserId,CertificateType,Certificate,SHA256,CertStatus,LastCheckDate,LastCheckStatus) VALUES (" & CStr(lngUserId) & "," & SqlForString(strCertType) & ",@Certificate," & SqlForString(strCertHash) & "," & SqlForString(strCertStatusDbValue, True) & ",GetDate()," & SqlForString(strLastCheckStatusDbValue, True) & ")"
            Else
                strSql = "UPDATE " & m_strDbName & "..UserCertificates SET Certificate=@Certificate, SHA256=" & SqlForString(strCertHash) & ", CertStatus=" & SqlForString(strCertStatusDbValue, True) & ", LastCheckDate=GetDate(), LastCheckStatus=" & SqlForString(strLastCheckStatusDbValue, True) & " WHERE HostUserId=" & lngUserId & " AND CertificateType=" & SqlForString(strCertType)
            End If
        End If

        Dim oleConn As SqlConnection
        Try
            oleConn = New SqlConnection(m_strConn)
            oleConn.Open()
            Dim oleCmd As New SqlCommand(strSql, oleConn)
            ' This one parameter fills @Certificate in each of the four statements above.
            oleCmd.Parameters.Add("@Certificate", SqlDbType.Binary)
            oleCmd.Parameters("@Certificate").Value = bAuthCert
            ' Size is set to the full byte count so the whole certificate is sent.
            oleCmd.Parameters("@Certificate").Size = bAuthCert.Length()
            oleCmd.ExecuteNonQuery()
        Catch ex As Exception
            strDbError = "Error saving data: " & ex.Message
            If oleConn IsNot Nothing Then oleConn.Close()
            oleConn = Nothing
            Return False
        End Try
        oleConn.Close()
        Return True
    End Function
    '-------------------------------------------------------------
    ' Function:  UpdateUserAuthCert
    ' Description: Update check status for matching UserCertificates row
    ' Inputs:  fPivCert - Flag to specify PIV Authentication Cert or CAC Authentication Cert
    '          bAuthCert - binary data of the Cert
    '          lngUserId - User ID from UserCertificates
    '          eCertStatus & eCheckStatus - Indicate the status to be updated
    ' Outputs:   return true if function succeeded, if false then error was set in strDBError
    Public Function UpdateUserAuthCert(ByVal fPivCert As Boolean,
                                                   ByVal bAuthCert As Byte(),
                                                   ByVal lngUserId As Long, _
                                                   ByVal eCertStatus As CertCheck.enCertStatus,
                                                   ByVal eCheckStatus As CertCheck.enLastCheckStatus,
                                                   ByRef intUpdateCount As Integer,
                                                   ByRef strDbError As String) As Boolean
        strDbError = ""
        intUpdateCount = 0
        If (bAuthCert Is Nothing) Then
            strDbError = "cert data is NULL"
            Return False
        End If

        Dim strCertHash = ""
        If (GetSha256Hash(bAuthCert, strCertHash, strDbError) = False) Then
            strDbError = "GetSha256Hash failed: " & strDbError
            Return False
        End If

        Dim strCertType As String
        If (fPivCert) Then
            strCertType = "PIVAuthenticationCert"
        Else
            strCertType = "CardAuthenticationCert"
        End If

        'sql statement
        Dim strCertStatusDbValue = GetCertStatusDbValue(eCertStatus)
        Dim strLastCheckStatusDbValue = GetLastCheckStatusDbValue(eCheckStatus)
        ' The SHA256 term limits the update to the row holding this exact certificate. If the
        ' stored certificate has since been replaced, nothing is updated, intUpdateCount stays 0
        ' and the call still returns True.
        Dim strSql As String = "UPDATE " & m_strDbName & "..UserCertificates SET CertStatus=" & SqlForString(strCertStatusDbValue, True) & ", LastCheckDate=GetDate(), LastCheckStatus=" & SqlForString(strLastCheckStatusDbValue, True) & " WHERE HostUserId=" & lngUserId & " AND CertificateType=" & SqlForString(strCertType) & " AND SHA256=" & SqlForString(strCertHash)
        Try
            ' The count returned here is the only sign that no row matched.
            intUpdateCount = ExecOleDbNonQuery(strSql, m_strConn, Nothing, True, True, Me.m_strAppRole, Me.m_strAppRolePassword)
        Catch ex As Exception
            strDbError = "Exception: " & ex.Message
            Return False
        End Try
        Return True
    End Function

    '-------------------------------------------------------------
    ' Function:  CheckForUserAuthCert
    ' Description:  Check the database to see if the user has the new certificate
    ' Inputs:  fPivCert - Flag to specify PIV Authentication Cert or CAC Authentication Cert
    '          bAuthCert - binary data of the Cert
    '          lngUserId - User ID from Users
    ' Outputs: Return true if function succeeded, if false then error was set in strDBError
    ' Outputs:   returns sets flag if found. 
    Public Function CheckForUserAuthCert(ByVal fPivCert As Boolean,
                                         ByVal bAuthCert As Byte(),
                                         ByVal lngUserId As Long,
                                         ByRef fFound As Boolean,
                                         ByRef strCertHash As String,
                                         ByRef strDbError As String) As Boolean
        strDbError = ""
        fFound = False
        strCertHash = ""

        If (bAuthCert Is Nothing) Then
            strDbError = "cert data is NULL"
            Return False
        End If

        Dim strCertHashValue = ""
        If (GetSha256Hash(bAuthCert, strCertHashValue, strDbError) = False) Then
            strDbError = "GetSha256Hash failed: " & strDbError
            Return False
        End If

        Dim strCertType As String
        If (fPivCert) Then
            strCertType = "PIVAuthenticationCert"
        Else
            strCertType = "CardAuthenticationCert"
        End If

        ' User, type and hash are matched together, so fFound means this exact certificate is
        ' stored, not just any certificate of that type.
        Dim strSql = "SELECT Count(*) FROM " & m_strDbName & "..UserCertificates WHERE HostUserId=" & CStr(lngUserId) & " AND CertificateType=" & SqlForString(strCertType) & " AND SHA256=" & SqlForString(strCertHashValue)
        Dim dtsSelect As DataSet = Nothing
        Try
            dtsSelect = GetOleDbDataSet(strSql, m_strConn, Me.m_strAppRole, Me.m_strAppRolePassword)
        Catch ex As Exception
            strDbError = "Error selecting count: " & ex.Message
            Return False
        End Try

        Dim countData As Int64

        ' A count that cannot be read is treated as not found, and the call still returns True.
        If (GetFirstValue(dtsSelect, countData)) Then
            dtsSelect = Nothing
            If (countData > 0) Then
                fFound = True
                ' strCertHash is filled only on a match; otherwise it stays "".
                strCertHash = strCertHashValue
            End If
            Return True
        Else
            dtsSelect = Nothing
            Return True
        End If
    End Function
    '-------------------------------------------------------------
    ' Function:  SaveAuthCertToPSGTable
    ' Description: Insert or update the PIV Authentication Cert to [PSG]
    ' Inputs:  bAuthCert - binary data of the Cert
    '          lngUserId - UserId from users table
    ' Outputs:   return true if function succeeded, if false then error was set in strDBError
    Public Function SaveAuthCertToPSGTable(ByVal bAuthCert As Byte(), ByVal lngUserId As Long, ByRef strDbError As String) As Boolean
        strDbError = ""

        Dim fInsert As Boolean = True
        ' The count, UPDATE and DELETE on this table are keyed on HostUserId alone, with no
        ' certificate type. Any existing row for the user is overwritten or removed.
        Dim strSql = "SELECT Count(*) FROM " & m_strDbName & "..PSGUserCredentialCertificates WHERE HostUserId=" & CStr(lngUserId)
        Dim dtsCount As DataSet = Nothing
        Try
            dtsCount = GetOleDbDataSet(strSql, m_strConn, Me.m_strAppRole, Me.m_strAppRolePassword)
        Catch ex As Exception
            strDbError = "Error selecting count: " & ex.Message
            Return False
        End Try

        Dim countData As Int64
        If (GetFirstValue(dtsCount, countData)) Then
            If (countData > 0) Then fInsert = False
        End If
        dtsCount = Nothing

        ' A Nothing certificate means remove. The user's row is deleted, and if none exists the
        ' call succeeds without writing anything.
        If (bAuthCert Is Nothing) Then
            If (fInsert) Then
                'if it's a 'remove' and the record does not exist, then we are done
                Return True
            Else
                strSql = "DELETE FROM " & m_strDbName & "..PSGUserCredentialCertificates WHERE HostUserId=" & CStr(lngUserId)
                Try
                    'might throw exception on error
                    ExecOleDbNonQuery(strSql, m_strConn, Nothing, True, True, Me.m_strAppRole, Me.m_strAppRolePassword)
                Catch ex As Exception
                    strDbError = "Error executing query: '" & strSql & "'; Error is: " & ex.Message
                    Return False
                End Try
            End If
        Else
            'form query with the @authCert parameter - standard practice, xsite-compatible.
            If (fInsert) Then
                strSql = "INSERT INTO " & m_strDbName & "..PSGUserCredentialCertificates (HostUserId, AuthCert) VALUES (" & CStr(lngUserId) & ",@authCert)"
            Else
                strSql = "UPDATE " & m_strDbName & "..PSGUserCredentialCertificates SET AuthCert=@authCert WHERE HostUserId=" & CStr(lngUserId)
            End If

            Dim oleConn As SqlConnection
            Try
                oleConn = New SqlConnection(m_strConn)
                oleConn.Open()
                Dim oleCmd As New SqlCommand(strSql, oleConn)
                oleCmd.Parameters.Add("@authCert", SqlDbType.Binary)
                oleCmd.Parameters("@authCert").Value = bAuthCert
                oleCmd.Parameters("@authCert").Size = bAuthCert.Length
                oleCmd.ExecuteNonQuery()
            Catch ex As Exception
                strDbError = "Error saving data: " & ex.Message
                If oleConn IsNot Nothing Then oleConn.Close()
                oleConn = Nothing
                Return False
            End Try
            oleConn.Close()
        End If

        Return True
    End Function

    '-------------------------------------------------------------
    ' Function:  SavePrimaryPhoto
    ' Description: insert image into UserImages table, and set PhotoID in Users table
    ' Inputs:    intUserId - User of record to be updated
    '            bPhoto - binary data to be stored; either JPG or PNG format
    ' Outputs:   returns true if successful; false if failed, and error is set. 
    '            fPrevPhotoOverwritten - set to true if any previous photo was overwritten (i.e., it existed before and it replaced - user still has one)
    '            If true, then lngPrevPhotoId identifies the UserImageID of the overwritten record
    Public Function SavePrimaryPhoto(ByVal intUserId As Integer, ByVal bPhoto As Byte(), ByRef fPrevPhotoOverwritten As Boolean, ByRef lngPrevPhotoId As Long, ByRef strDbError As String) As Boolean

        strDbError = ""
        fPrevPhotoOverwritten = False
        lngPrevPhotoId = -1

        'create connection with new pooling setting
        Dim strConnString = GetConnString()
        Dim conTST As New SqlConnection(strConnString)

        'first, set the velocity sp_setAppRole role that allows updates
        Dim comTST As SqlCommand
        Dim strSql As String
        Dim dtsAudits As DataSet

        'store the newly saved photo image id for later updates
        Dim lngNewUserImageId As Long
        Dim lngCurPhotoId As Long
        Dim fNewUserImageSaved As Boolean = False

        Try
            conTST.Open()
            Dim strEx As String

            ' The application role must be set first and on this same connection. Every later
            ' command in this method reuses conTST and so runs under that role.
            strEx = "sp_setAppRole " & SqlForString(Me.m_strAppRole) & "," & SqlForString(Me.m_strAppRolePassword)
            Dim velocityComTST As New SqlCommand(strEx, conTST)
            velocityComTST.ExecuteNonQuery()

            'get current PhotoID
            strSql = "SELECT PhotoID FROM " & m_strDbName & "..Users WHERE HostUserID=" & CStr(intUserId)
            dtsAudits = GetOleDbDataSet(strSql, "", conTST, False, True)
            ' No Users row for intUserId ends the call with an error before any image is written.
            If (GetFirstValue(dtsAudits, lngCurPhotoId) = False) Then
                'user's "primary" photo record doesn't exist??  shouldn't happen
                conTST.Close()
                strDbError = "user with id: '" & CStr(intUserId) & "' was not found"
                Return False
            Else
                dtsAudits = Nothing
                If (lngCurPhotoId = 1 Or lngCurPhotoId = 2) Then
                    '1 and 2 are "known N/A values, and we do not overwrite these (just allow these UserImage records to exist without any user (e.g., "Noimage")
                    fNewUserImageSaved = True
                    'allocate a new UserImages record with the photo in it; then update users with a PhotoID to it.
                    strSql = "INSERT INTO " & m_strDbName & "..UserImages (Image) VALUES (@image) SELECT @@IDENTITY AS NewUserImageID"
                    comTST = New SqlCommand(strSql, conTST)
                    comTST.Parameters.Add("@image", SqlDbType.Binary)
                    comTST.Parameters("@image").Value = bPhoto
                    ' A Nothing bPhoto throws here or at the UPDATE below, and the Catch turns
                    ' that into a False return with the error set.
                    comTST.Parameters("@image").Size = bPhoto.Length
                    Dim adapter As New SqlDataAdapter(comTST)
                    dtsAudits = New DataSet
                    adapter.Fill(dtsAudits)
                    If (GetFirstValue(dtsAudits, lngNewUserImageId) = False) Then
                        strDbError = "unexpected error: unable to get id of newly saved image"
                        conTST.Close()
                        dtsAudits = Nothing
                        comTST = Nothing
                        Return False
                    End If
                    dtsAudits = Nothing
                    comTST = Nothing
                Else
                    'Normal Scenario.  A photo previous existed, and now we replace it.
                    strSql = "UPDATE " & m_strDbName & "..UserImages SET Image=@image WHERE UserImageId=" & lngCurPhotoId
                    ' These outputs are set before the UPDATE runs. If it throws they stay set
                    ' while the call returns False, so read them only after a True return.
                    fPrevPhotoOverwritten = True
                    lngPrevPhotoId = lngCurPhotoId
                    comTST = New SqlCommand(strSql, conTST)
                    comTST.Parameters.Add("@image", SqlDbType.Binary)
                    comTST.Parameters("@image").Value = bPhoto
                    comTST.Parameters("@image").Size = bPhoto.Length()
                    comTST.ExecuteNonQuery()
                End If
            End If
        Catch e As Exception
            strDbError = "Error updating to UserImages: " & e.Message
            conTST.Close()
            conTST = Nothing
            comTST = Nothing
            Return False
        End Try
        comTST = Nothing

        ' Users.PhotoID changes only after the new image row exists. If this UPDATE fails, that
        ' UserImages row stays in the table with no user pointing at it.
        If (fNewUserImageSaved) Then
            'if we allocated a new photo image for the user, we now have to update his record.
            strSql = "UPDATE " & m_strDbName & "..Users SET PhotoID=" & lngNewUserImageId & " WHERE HostUserId=" & CStr(intUserId)
            Try
                comTST = New SqlCommand(strSql, conTST)
                comTST.ExecuteNonQuery()
            Catch e As Exception
                strDbError = "Error updating user record's PhotoID: " & e.Message
                conTST.Close()
                comTST = Nothing
                Return False
            End Try
        End If

        conTST.Close()
        comTST = Nothing
        Return True

    End Function
    Public Function ReadVelocityConfig(ByRef strError As String, Optional ByVal CardProfileID As Integer = 0) As Boolean

        strError = ""

        Try

            ' Rows for profile 0 and for the requested profile are both read, sorted by
            ' Application and then CardProfileID ascending. Within each Application the profile-0
            ' rows are applied first, and a profile-specific row for the same Property overwrites
            ' them. Example: LogLevel "2" under profile 0 and "4" under profile 3, read with
            ' CardProfileID 3, leaves g_LogLevel at "4". With the default of 0, only the shared
            ' rows are read.
            Dim dtsConfig As DataSet = GetOleDbDataSet("SELECT [Application], [Property], [Value], CardProfileID FROM [PIVCertCheckingServiceConfig] Where (CardProfileID = 0 OR CardProfileID =" & CardProfileID & ") Order By [Application] ASC, CardProfileID Asc", m_strConn, m_strAppRole, m_strAppRolePassword)
            Dim rwConfig As DataRow = Nothing
            Dim rows As DataRowCollection

            rows = GetRows(dtsConfig)
            Log("Reading Config", enLogLevels.logINFO, 0)

            Log("CardProfileID used is " & CardProfileID, enLogLevels.logDEBUG, 1)

            ' The globals are not reset before this loop, so a property missing from the table
            ' keeps whatever value it already had.
            For Each rwConfig In rows
                ' Rows whose Application is neither of the two below are skipped without a log
                ' entry.
                Select Case Trim(GetDBValue(rwConfig, "Application"))
                    Case "FRTCValidationOptions"
                        Dim strProperty = Trim(GetDBValue(rwConfig, "Property"))
                        Select Case strProperty
                            Case "CAKCertCheck"
                                g_FrtcOptions.CAKCertCheck = Trim(GetDBValue(rwConfig, "Value"))

                            Case "CertExpiryAfterChuidExpiryValidator"
                                g_FrtcOptions.CertExpiryAfterChuidExpiryValidator = Trim(GetDBValue(rwConfig, "Value"))

                            Case "CHUIDExpiryValidator"
                                g_FrtcOptions.CHUIDExpiryValidator = Trim(GetDBValue(rwConfig, "Value"))

                            Case "CHUIDSignatureInvalidValidator"
                                g_FrtcOptions.CHUIDSignatureInvalidValidator = Trim(GetDBValue(rwConfig, "Value"))

                            Case "CHUIDToCertValidator"
                                g_FrtcOptions.CHUIDToCertValidator = Trim(GetDBValue(rwConfig, "Value"))

                            Case "PAKCertCheck"
                                g_FrtcOptions.PAKCertCheck = Trim(GetDBValue(rwConfig, "Value"))

                            Case "PhotoSignatureInvalidValidator"
                                g_FrtcOptions.PhotoSignatureInvalidValidator = Trim(GetDBValue(rwConfig, "Value"))

                            Case "RequiredDataValidator_CAC"
                                g_FrtcOptions.RequiredDataValidator_CAC = Trim(GetDBValue(rwConfig, "Value"))

                            Case "RequiredDataValidator_CHUID"
                                g_FrtcOptions.RequiredDataValidator_CHUID = Trim(GetDBValue(rwConfig, "Value"))

                            Case "RequiredDataValidator_PHOTO"
                                g_FrtcOptions.RequiredDataValidator_PHOTO = Trim(GetDBValue(rwConfig, "Value"))

                            Case "RequiredDataValidator_PIV"
                                g_FrtcOptions.RequiredDataValidator_PIV = Trim(GetDBValue(rwConfig, "Value"))

                            Case "CHUIDCertCheck"
                                g_FrtcOptions.CHUIDCertCheck = Trim(GetDBValue(rwConfig, "Value"))

                            Case "PHOTOCertCheck"
                                g_FrtcOptions.PHOTOCertCheck = Trim(GetDBValue(rwConfig, "Value"))

                            Case "LogLevel"
                                g_LogLevel = Trim(GetDBValue(rwConfig, "Value"))

                            Case "RequiredDataValidator_SECURITYOBJ"
                                g_FrtcOptions.RequiredDataValidator_SecurityObject = Trim(GetDBValue(rwConfig, "Value"))

                            Case "SecurityObjectSignatureInvalidValidator"
                                g_FrtcOptions.SecurityObjectSignatureInvalidValidator = Trim(GetDBValue(rwConfig, "Value"))

                            Case "CPVFlags"
                                ' The trimmed text is converted implicitly to Integer for
                                ' getCPVFlagsInUse. A non-numeric value throws, which ends the
                                ' loop in the outer Catch, so the method returns False with only
                                ' the earlier rows applied. The option keeps the readable flag
                                ' list, not the number.
                                g_FrtcOptions.CPVFlags = getCPVFlagsInUse(Trim(GetDBValue(rwConfig, "Value")))

                            Case "UseStrictAKIDSKIDChaining"
                                g_FrtcOptions.UseStrictAKIDSKIDChaining = Trim(GetDBValue(rwConfig, "Value"))

                            Case "UseStrictNameChaining"
                                g_FrtcOptions.UseStrictNameChaining = Trim(GetDBValue(rwConfig, "Value"))

                            Case "FICAMStrictCompliance"
                                g_FrtcOptions.FICAMStrictCompliance = Trim(GetDBValue(rwConfig, "Value"))

                            Case "PAKPolicy"
                                g_FrtcOptions.PAKPolicy = Trim(GetDBValue(rwConfig, "Value"))

                            ' Accepted and ignored, so it is not logged as unimplemented.
                            Case "LogSuccessfulValidations"
                                'do nothing

                            Case "CAKPolicy"
                                g_FrtcOptions.CAKPolicy = Trim(GetDBValue(rwConfig, "Value"))

                            Case "CHUIDPolicy"
                                g_FrtcOptions.CHUIDPolicy = Trim(GetDBValue(rwConfig, "Value"))

                            Case "PAKEKU"
                                g_FrtcOptions.PAKEKU = Trim(GetDBValue(rwConfig, "Value"))

                            Case "CAKEKU"
                                g_FrtcOptions.CAKEKU = Trim(GetDBValue(rwConfig, "Value"))

                            Case "CHUIDEKU"
                                g_FrtcOptions.CHUIDEKU = Trim(GetDBValue(rwConfig, "Value"))

                            Case "FingerprintCertCheck"
                                g_FrtcOptions.FINGERPRINTCertCheck = Trim(GetDBValue(rwConfig, "Value"))

                            Case "FingerprintSignatureInvalidValidator"
                                g_FrtcOptions.FingerPrintSignatureInvalidValidator = Trim(GetDBValue(rwConfig, "Value"))

                            Case "RequiredDataValidator_FINGERPRINT"
                                g_FrtcOptions.RequiredDataValidator_FingerPrint = Trim(GetDBValue(rwConfig, "Value"))

                            Case Else
                                ' Unknown properties are only logged at debug level and change
                                ' nothing.
                                Log("FRTCValidationOptions:" & Trim(GetDBValue(rwConfig, "Property")) & " item found in dabatabase, but not implemented in code.", enLogLevels.logDEBUG, 0)
                        End Select

                    Case "certCheckApi"
                        Dim strProperty = Trim(GetDBValue(rwConfig, "Property"))
                        Select Case strProperty
                            ' These certCheckApi properties are recognised only so they do not
                            ' reach the "not implemented" debug message.
                            Case "certCheckApi"
                                'do nothing
                            Case "certCheckType"
                                'do nothing
                            Case "evsatorLicense"
                                'do nothing
                            Case "evsatorOcspUrls"
                                'do nothing
                            Case "evsatorScvpUrl"
                                'do nothing
                            Case "EvsaTorSystemID"
                                'do nothing
                            Case "FICAMStrictCompliance"
                                'do nothing
                            Case "certCheckTimeout"
                                g_ccTimeout = Trim(GetDBValue(rwConfig, "Value"))
                            Case "OCSPfailover"
                                g_bOCSPFailOver = Trim(GetDBValue(rwConfig, "Value"))
                            Case Else
                                Log("certCheckApi." & Trim(GetDBValue(rwConfig, "Property")) & " item found in dabatabase, but not implemented in code.", enLogLevels.logDEBUG, 0)
                        End Select

                End Select
            Next

            ' Show the values that were pulled from the sql table

            For Each field As System.Reflection.FieldInfo In GetType(structFrtcOptions).GetFields
                ' Every public field of structFrtcOptions is logged through reflection, so a new
                ' option field shows up here without changing this loop.
                Log(String.Format("{0}={1}", field.Name, field.GetValue(g_FrtcOptions)), enLogLevels.logINFO, 1)
            Next

            rwConfig = Nothing
            rows = Nothing

        Catch ex As Exception
            strError = "Could not fetch VelocityConfig: " & ex.Message
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' This uses the registry-based connection string, not m_strConn. Any exception is logged and
    ''' leaves the result False.
    ''' </summary>
    Public Function GetVelocityDBMode() As Boolean
        ' GetVelocityDBMode determines if the Velocity Cert Check service is installed (and presumably now running)
        ' by reading the original VelocityServices table.

        ' Assume that we are not registered for Velocity Cert Check
        Dim bIsVCC As Boolean = False

        ' The connection string will use the registry to get the different settings
        Using objConnection As New SqlConnection(GetConnectionString)

            ' Read the VelocityServices table to find a row where ServiceName = Velocity Cert Check Service 
            Dim cmd As New SqlCommand("SELECT Count(*) FROM [VelocityServices] Where [ServiceName] = 'Velocity Cert Check Service' " & "and [Installed] = 1", objConnection)
            Try
                ' If we returned a row then the flag will be True -> VelocityCertCheck service is installed
                objConnection.Open()
                ' Convert.ToBoolean gives False for a count of 0 and True for any other count; for
                ' example, 2 installed rows give True.
                bIsVCC = Convert.ToBoolean(cmd.ExecuteScalar)
                objConnection.Close()
            Catch ex As Exception
                ' No changes in configuration
                WriteToLog("Exception in GetVelocityDBMode: " & ex.Message, True)
            End Try
        End Using

        Return bIsVCC
    End Function

    ''' <summary>
    ''' This turns the CPVFlags bit mask into readable names for the log and the batch record. The
    ''' names and bit values are those of X509VerificationFlags, and bits above &amp;H800 are
    ''' ignored.
    ''' </summary>
    Private Function getCPVFlagsInUse(ByVal flags As Integer) As String
        Dim result As String
        Dim strFlags As String = ""
        strFlags &= IIf((flags And &H1) = &H1, "IgnoreNotTimeValid | ", "")
        strFlags &= IIf((flags And &H2) = &H2, "IgnoreCtlNotTimeValid | ", "")
        strFlags &= IIf((flags And &H4) = &H4, "IgnoreNotTimeNested | ", "")
        strFlags &= IIf((flags And &H8) = &H8, "IgnoreInvalidBasicConstraints | ", "")
        strFlags &= IIf((flags And &H10) = &H10, "AllowUnknownCertificateAuthority | ", "")
        strFlags &= IIf((flags And &H20) = &H20, "IgnoreWrongUsage | ", "")
        strFlags &= IIf((flags And &H40) = &H40, "IgnoreInvalidName | ", "")
        strFlags &= IIf((flags And &H80) = &H80, "IgnoreInvalidPolicy | ", "")
        strFlags &= IIf((flags And &H100) = &H100, "IgnoreEndRevocationUnknown | ", "")
        strFlags &= IIf((flags And &H200) = &H200, "IgnoreCtlSignerRevocationUnknown | ", "")
        strFlags &= IIf((flags And &H400) = &H400, "IgnoreCertificateAuthorityRevocationUnknown | ", "")
        strFlags &= IIf((flags And &H800) = &H800, "IgnoreRootRevocationUnknown | ", "")
        ' 0, or any value with none of these twelve bits set, gives "NoFlags".
        If (strFlags = "") Then
            result = "NoFlags"
        Else
            ' Each set bit adds "Name | ", so the last three characters are dropped. Example: &H11
            ' gives "IgnoreNotTimeValid | AllowUnknownCertificateAuthority".
            result = Left(strFlags, Len(strFlags) - 3)
        End If

        Return result
    End Function

    ''' <summary>
    ''' This inserts the batch header and returns its ID. It returns 0 if the insert or the ID read
    ''' fails, and the error is only logged.
    ''' </summary>
    Public Function StartValidationLog(CardProfileID As Integer, ByVal sOperator As String, ByVal sWorkstation As String) As Integer

        ' Returns the batch ID

        StartValidationLog = 0

        Dim sSQL As String = _
             "INSERT INTO [FICAMValidationConfigurationLog] " & _
             "(CardProfileID, StartTime, ConfigurationData, Type, Operator, Workstation) " & _
             "VALUES (@CardProfileID, @StartTime, @ConfigurationData, @Type, @Operator, @Workstation); " & _
             "Select SCOPE_IDENTITY();"

        Using SqlConn As New SqlConnection(GetConnectionString)

            ' create command object
            Dim SqlComm As New SqlCommand(sSQL, SqlConn)
            SqlComm.Parameters.Add("@CardProfileID", SqlDbType.Int)
            SqlComm.Parameters("@CardProfileID").Value = CardProfileID
            SqlComm.Parameters.Add("@StartTime", SqlDbType.DateTime)
            ' DateTime.Now is this machine's local clock, unlike the GetDate() used for
            ' certificate checks.
            SqlComm.Parameters("@StartTime").Value = DateTime.Now
            SqlComm.Parameters.Add("@ConfigurationData", SqlDbType.NVarChar)
            ' ConfigurationData is a snapshot of g_FrtcOptions at this moment, so options loaded
            ' after this call are not recorded for the batch.
            SqlComm.Parameters("@ConfigurationData").Value = GetConfigDataInfo()
            SqlComm.Parameters.Add("@Type", SqlDbType.TinyInt)
            SqlComm.Parameters("@Type").Value = 1       ' Batch type 1=User records
            SqlComm.Parameters.Add("@Operator", SqlDbType.NVarChar)
            SqlComm.Parameters("@Operator").Value = sOperator
            SqlComm.Parameters.Add("@Workstation", SqlDbType.NVarChar)
            SqlComm.Parameters("@Workstation").Value = sWorkstation

            Try
                ' open the connection and execute the command
                SqlConn.Open()
                StartValidationLog = Convert.ToInt32(SqlComm.ExecuteScalar)

            Catch ex As Exception
                ' Log exception
                Log("Exception in StartVlaidationLog: " & ex.Message, enLogLevels.logERROR, 0)
                'Return value is '0'

            End Try

            ' Close the database connection 
            SqlConn.Close()

        End Using

    End Function

    ''' <summary>
    ''' This sets EndTime on the batch row from StartValidationLog. A BatchID matching no row
    ''' updates nothing and raises no error, and exceptions are only logged.
    ''' </summary>
    Public Sub StopValidationLog(ByVal BatchID As Integer)

        Log("StopValidationLog  BatchID=" & BatchID, enLogLevels.logDEBUG, 0)

        ' BatchID is the ID to the record inserted at the start of the validation
        ' Stops the batch logging

        Dim sSQL As String = _
           "UPDATE [FICAMValidationConfigurationLog] SET EndTime=@EndTime " & _
             "WHERE FICAMValidationConfigurationID=" & BatchID & " ;"

        Using SqlConn As New SqlConnection(GetConnectionString)

            ' create command object
            Dim SqlComm As New SqlCommand(sSQL, SqlConn)
            SqlComm.Parameters.Add("@EndTime", SqlDbType.DateTime)
            SqlComm.Parameters("@EndTime").Value = DateTime.Now

            Try
                ' open the connection and execute the command
                SqlConn.Open()
                SqlComm.ExecuteNonQuery()

            Catch ex As Exception
                ' Log exception
                Log("Exception in StartVlaidationLog: " & ex.Message, enLogLevels.logERROR, 0)

            End Try

            ' Close database connection
            SqlConn.Close()

        End Using
    End Sub
    Public Function InsertValidationEvent(ByVal BatchID As Integer, _
                                          ByVal sValidatorName As String, _
                                          ByVal sOption As String, _
                                          ByVal sResult As String, _
                                          ByVal sDescription As String, _
                                          ByVal sUuid As String) As Boolean

        ' The result is set to False here and never changed, so success or failure shows only in
        ' the log, at debug level.
        InsertValidationEvent = Nothing

        ' Insert a validation result details

        Dim sSQL As String = _
            "INSERT INTO [FICAMValidationLog] " & _
            "([FICAMValidationConfigurationID], [ValidatorName], [Option], [Result], [Description], [Uuid], [ActionTaken]) " & _
            "VALUES (@FICAMValidationConfigurationID, @ValidatorName, @Option, @Result, @Description, @Uuid, @ActionTaken); "

        Using sqlConn As New SqlConnection(GetConnectionString)

            ' Create command object
            Dim sqlComm As New SqlCommand(sSQL, sqlConn)
            sqlComm.Parameters.Add("@FICAMValidationConfigurationID", SqlDbType.Int)
            sqlComm.Parameters("@FICAMValidationConfigurationID").Value = BatchID
            sqlComm.Parameters.Add("@ValidatorName", SqlDbType.NVarChar)
            sqlComm.Parameters("@ValidatorName").Value = sValidatorName
            sqlComm.Parameters.Add("@Option", SqlDbType.NVarChar)
            sqlComm.Parameters("@Option").Value = sOption
            sqlComm.Parameters.Add("@Result", SqlDbType.NVarChar)
            sqlComm.Parameters("@Result").Value = sResult
            sqlComm.Parameters.Add("@Description", SqlDbType.NVarChar)
            sqlComm.Parameters("@Description").Value = sDescription
            sqlComm.Parameters.Add("@Uuid", SqlDbType.NVarChar)
            sqlComm.Parameters("@Uuid").Value = sUuid
            sqlComm.Parameters.Add("@ActionTaken", SqlDbType.NVarChar)
            ' ActionTaken is always written as an empty string.
            sqlComm.Parameters("@ActionTaken").Value = ""

            Try
                ' Open connection and execute the command
                sqlConn.Open()
                sqlComm.ExecuteNonQuery()

            Catch ex As Exception
                ' Log exception
                Log("Exception in InsertValidationEvent: " & ex.Message, enLogLevels.logDEBUG, 0)

            End Try

            ' Close database connection.
            sqlConn.Close()

        End Using

    End Function
    ''' <summary>
    ''' Lines are joined with Environment.NewLine, with none after the last. Only the listed options
    ''' are recorded, not every field of g_FrtcOptions, and CPVFlags is already the readable list
    ''' from getCPVFlagsInUse.
    ''' </summary>
    Private Function GetConfigDataInfo() As String

        'This function collects Confguration Data to information write in the ValidationLog table

        Dim sConfigData As String = ""

        With g_FrtcOptions
            sConfigData &= "Strict Compliance mode=" & .FICAMStrictCompliance & Environment.NewLine
            sConfigData &= "PAK Required =" & .RequiredDataValidator_PIV & Environment.NewLine
            sConfigData &= "CHUID Object Required=" & .RequiredDataValidator_CHUID & Environment.NewLine
            sConfigData &= "Photo Object Required=" & .RequiredDataValidator_PHOTO & Environment.NewLine
            sConfigData &= "Sec. Obj. Required=" & .RequiredDataValidator_SecurityObject & Environment.NewLine
            sConfigData &= "PIV Cert Expiry after CHUID=" & .CertExpiryAfterChuidExpiryValidator & Environment.NewLine
            sConfigData &= "CHUID Expiry Check=" & .CHUIDExpiryValidator & Environment.NewLine
            sConfigData &= "Uuid consistency check=" & .CHUIDToCertValidator & Environment.NewLine
            sConfigData &= "CHUID Sig. Check=" & .CHUIDSignatureInvalidValidator & Environment.NewLine
            sConfigData &= "Photo Sig. Check=" & .PhotoSignatureInvalidValidator & Environment.NewLine
            sConfigData &= "Sec. Obj. Sig. Check=" & .SecurityObjectSignatureInvalidValidator & Environment.NewLine
            sConfigData &= "PAK Cert check=" & .PAKCertCheck & Environment.NewLine
            sConfigData &= "CAK Cert check=" & .CAKCertCheck & Environment.NewLine
            sConfigData &= "CHUID cert check=" & .CHUIDCertCheck & Environment.NewLine
            sConfigData &= "PHOTO Cert check=" & .PHOTOCertCheck & Environment.NewLine
            sConfigData &= "strict AKID-SKID chaining=" & .UseStrictAKIDSKIDChaining & Environment.NewLine
            sConfigData &= "strict name chaining=" & .UseStrictNameChaining & Environment.NewLine
            sConfigData &= "CPVFlags= " & .CPVFlags

        End With

        Return sConfigData

    End Function

    Private Function GetConnectionString() As String
        'This function gets Velocity databse info from the registry to build a connection string
        'NOTE:  The code will look at the 64 bit uninstall key and if it can't get the information
        ' it will try the 32 bit key (thi supports both 32 and 64 bit OS's)

        Dim sServerName As String = ""
        Dim sDatabase As String = ""
        Dim sTimeOut As String = ""
        Dim sConnString As String = ""

        Try
            ' Connection parameters - get info from the registry

            'First look in the 64 and then in the 32 bit key.
            ' If we do not find data in one key, the result will be the Null string "" from the registry Read
            ' This way, either, a 32-bit or a 64-bit OS on a 64-bit OS will work.
            sServerName = CType(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database",
                                         "ServerName", ""), String)

            If (sServerName = "") Then
                sServerName = CType(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database",
                                         "ServerName", ""), String)

            End If

            sDatabase = CType(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database",
                                        "Database", ""), String)

            If (sDatabase = "") Then
                sDatabase = CType(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database",
                                        "Database", ""), String)
            End If

            ' The default "15" applies only when the key exists without this value. A missing key
            ' gives Nothing and falls through to the Wow6432Node read, whose default is "".
            sTimeOut = CType(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database",
                                       "SQLServerStartTimout", "15"), String)
            If (sTimeOut = "") Then
                sTimeOut = CType(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database",
                                       "SQLServerStartTimout", ""), String)
            End If

            ' Example result: "Server=SRV1;Database=DB1;Trusted_Connection=yes;Connect
            ' Timeout=15;Pooling=False".
            sConnString = "Server=" & sServerName & ";Database=" & sDatabase & ";Trusted_Connection=yes"
            sConnString &= ";Connect Timeout=" & sTimeOut & ";Pooling=False"

        Catch ex As Exception
            ' After a registry exception the returned string is "". The caller then gets an
            ' exception from Open, which each caller here catches and logs.
            WriteToLog("Exception in GetConnString: " & ex.Message, True)
        End Try

        Return sConnString

    End Function

    Public Sub UpdateEvsatorSystemId(systemID As String)

        ' The row is inserted only when none exists for this Application and Property, whatever
        ' its CardProfileID, so an existing value is never changed. CardProfileID 0 puts it among
        ' the shared rows that ReadVelocityConfig reads for every profile.
        Dim sSQL As String = "if not exists (select * from [PIVCertCheckingServiceConfig] where [Property] = 'EvsaTorSystemID' AND [Application] = 'certCheckApi') insert into [PIVCertCheckingServiceConfig] ([Application], [Property], [Value], [CardProfileID]) values (@Application, @property, @value, @CardProfileID);"

        Using sqlConn As New SqlConnection(GetConnectionString)

            ' Create command object
            Dim sqlComm As New SqlCommand(sSQL, sqlConn)
            sqlComm.Parameters.Add("@Application", SqlDbType.NVarChar)
            sqlComm.Parameters("@Application").Value = "certCheckApi"
            sqlComm.Parameters.Add("@property", SqlDbType.NVarChar)
            sqlComm.Parameters("@property").Value = "EvsaTorSystemID"
            sqlComm.Parameters.Add("@value", SqlDbType.NVarChar)
            sqlComm.Parameters("@value").Value = systemID
            sqlComm.Parameters.Add("@CardProfileID", SqlDbType.Int)
            sqlComm.Parameters("@CardProfileID").Value = 0

            Try
                ' Open connection and execute the command
                sqlConn.Open()
                sqlComm.ExecuteNonQuery()

            Catch ex As Exception
                ' Log exception
                Log("Exception in UpdateEvsatorSystemId: " & ex.Message, enLogLevels.logERROR, 0)

            End Try

            ' Close database connection.
            sqlConn.Close()

        End Using
    End Sub

End Class
