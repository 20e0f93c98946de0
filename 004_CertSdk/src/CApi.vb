''' <summary>
''' Changes to users, credentials and user-defined fields in the Velocity database. Every call
''' opens its own connection with the "Velocity Users" application role, returns False with
''' strError set on any failure, and takes its values as SQL parameters.
''' </summary>
Public Class CApi

    Public Class CUdfValue
        Public m_intUdf As Integer
        Public m_strValue As String

        Public Sub New(ByVal intUdf As Integer, ByVal strValue As String)
            m_intUdf = intUdf
            m_strValue = strValue
        End Sub
    End Class

    Private Const APP_ROLE As String = "Velocity Users"

    Public Shared Function AddUser(ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRolePassword As String, ByVal strFirstName As String, ByVal strLastName As String, ByRef intNewId As Integer, ByRef strError As String) As Boolean
        Dim objId As Object = Nothing
        If Not RunSql(strSqlServer, strDatabase, strAppRolePassword, strError, objId,
                      "INSERT INTO Users (FirstName, LastName) VALUES (@p0, @p1); SELECT @@IDENTITY", strFirstName, strLastName) Then Return False
        intNewId = CInt(objId)
        Return True
    End Function

    Public Shared Function AddUserToPersonGroup(ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRolePassword As String, ByVal intUserId As Integer, ByVal intPersonGroupId As Integer, ByRef strError As String) As Boolean
        Return RunSql(strSqlServer, strDatabase, strAppRolePassword, strError, Nothing,
                      "INSERT INTO PersonGroupMembers (PersonGroupID, HostUserId) SELECT PersonGroupID, @p1 FROM PersonGroups WHERE PersonGroupID=@p0", intPersonGroupId, intUserId)
    End Function

    ''' <summary>
    ''' The new credential takes the template's description and starts activated.
    ''' </summary>
    Public Shared Function CreateCredentialFromTemplate(ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRolePassword As String, ByVal intUserId As Integer, ByVal intTemplateId As Integer, ByRef intCredentialId As Integer, ByRef strError As String) As Boolean
        Dim objId As Object = Nothing
        If Not RunSql(strSqlServer, strDatabase, strAppRolePassword, strError, objId,
                      "INSERT INTO UserCredentials (HostUserId, HostDescription, HostIsActivated, fDeactivated) " &
                      "SELECT @p0, HostDescription, 1, 0 FROM CredentialTemplates WHERE CredentialTemplateId=@p1; SELECT @@IDENTITY", intUserId, intTemplateId) Then Return False
        intCredentialId = CInt(objId)
        Return True
    End Function

    Public Shared Function DeleteCredential(ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRolePassword As String, ByVal intUserId As Integer, ByVal intCredentialId As Integer, ByRef strError As String) As Boolean
        Return RunSql(strSqlServer, strDatabase, strAppRolePassword, strError, Nothing,
                      "DELETE FROM UserCredentials WHERE HostUserId=@p0 AND CredentialId=@p1", intUserId, intCredentialId)
    End Function

    Public Shared Function DisableCredential(ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRolePassword As String, ByVal intUserId As Integer, ByVal intCredentialId As Integer, ByRef strError As String) As Boolean
        Return RunSql(strSqlServer, strDatabase, strAppRolePassword, strError, Nothing,
                      "UPDATE UserCredentials SET fDeactivated=1 WHERE HostUserId=@p0 AND CredentialId=@p1", intUserId, intCredentialId)
    End Function

    Public Shared Function EnableCredential(ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRolePassword As String, ByVal intUserId As Integer, ByVal intCredentialId As Integer, ByRef strError As String) As Boolean
        Return RunSql(strSqlServer, strDatabase, strAppRolePassword, strError, Nothing,
                      "UPDATE UserCredentials SET fDeactivated=0 WHERE HostUserId=@p0 AND CredentialId=@p1", intUserId, intCredentialId)
    End Function

    ''' <summary>
    ''' fRevoke True suspends the credential (IsRevoked=1); False lifts the suspension.
    ''' </summary>
    Public Shared Function UpdateRevokeCredential(ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRolePassword As String, ByVal intUserId As Integer, ByVal intCredentialId As Integer, ByVal fRevoke As Boolean, ByRef strError As String) As Boolean
        Return RunSql(strSqlServer, strDatabase, strAppRolePassword, strError, Nothing,
                      "UPDATE UserCredentials SET IsRevoked=@p2 WHERE HostUserId=@p0 AND CredentialId=@p1", intUserId, intCredentialId, If(fRevoke, 1, 0))
    End Function

    Public Shared Function SaveUdfValues(ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRolePassword As String, ByVal intUserId As Integer, ByVal arrUdfs() As CUdfValue, ByRef strError As String) As Boolean
        If arrUdfs Is Nothing Then
            strError = "no udf values given"
            Return False
        End If
        For Each objUdf As CUdfValue In arrUdfs
            If Not SaveSingleUDF(objUdf.m_intUdf, objUdf.m_strValue, strError, strSqlServer, strDatabase, strAppRolePassword, intUserId) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Saves the values, then sets the user's affiliation from the value given for intAffiliateUdf.
    ''' </summary>
    Public Shared Function SaveUdfValuesAndAffiliate(ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRolePassword As String, ByVal intUserId As Integer, ByVal arrUdfs() As CUdfValue, ByRef strError As String, ByVal intAffiliateUdf As Integer) As Boolean
        If Not SaveUdfValues(strSqlServer, strDatabase, strAppRolePassword, intUserId, arrUdfs, strError) Then Return False
        For Each objUdf As CUdfValue In arrUdfs
            If objUdf.m_intUdf = intAffiliateUdf Then
                Return RunSql(strSqlServer, strDatabase, strAppRolePassword, strError, Nothing,
                              "UPDATE Users SET Affiliation=@p1 WHERE HostUserId=@p0", intUserId, objUdf.m_strValue)
            End If
        Next
        Return True
    End Function

    Public Shared Function SaveSingleUDF(ByVal intUdf As Integer, ByVal strValue As String, ByRef strError As String, ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRolePassword As String, ByVal intUserId As Integer) As Boolean
        Return RunSql(strSqlServer, strDatabase, strAppRolePassword, strError, Nothing,
                      "DELETE FROM UserDefinedFields WHERE UserID=@p0 AND FieldNo=@p1; " &
                      "INSERT INTO UserDefinedFields (UserID, FieldNo, Value) VALUES (@p0, @p1, @p2)", intUserId, intUdf, If(strValue, ""))
    End Function

    ''' <summary>
    ''' Runs strSql with the values as @p0, @p1, ... and hands back the first column of its
    ''' result in objResult. A statement that changes no row counts as a failure.
    ''' </summary>
    Private Shared Function RunSql(ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRolePassword As String, ByRef strError As String, ByRef objResult As Object, ByVal strSql As String, ByVal ParamArray arrValues() As Object) As Boolean
        strError = ""
        Try
            Using conn As New SqlConnection("Server=" & strSqlServer & ";Database=" & strDatabase & ";Trusted_Connection=yes")
                conn.Open()
                Using cmdRole As New SqlCommand("sp_setapprole", conn)
                    cmdRole.CommandType = CommandType.StoredProcedure
                    cmdRole.Parameters.AddWithValue("@rolename", APP_ROLE)
                    cmdRole.Parameters.AddWithValue("@password", strAppRolePassword)
                    cmdRole.ExecuteNonQuery()
                End Using
                Using cmd As New SqlCommand(strSql, conn)
                    For i As Integer = 0 To UBound(arrValues)
                        cmd.Parameters.AddWithValue("@p" & i, arrValues(i))
                    Next
                    Using rdr As SqlDataReader = cmd.ExecuteReader()
                        If rdr.Read() Then objResult = rdr(0)
                        rdr.Close()
                        If rdr.RecordsAffected < 1 Then
                            strError = "no matching row"
                            Return False
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            strError = ex.Message
            Return False
        End Try
        Return True
    End Function

End Class
