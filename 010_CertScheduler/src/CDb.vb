' Reads and writes a certificate-checking service's SQL Server database. It lists a user's
' credentials by activation state, loads stored user certificates for checking, reads
' configuration and mode flags, and records validation batches together with the events inside
' each batch. There are two connection paths: the OleDb queries go through the MyData helpers
' using m_strConn and the application role, while the SqlClient methods each open a new connection
' from GetConnString, which builds a trusted-connection string from the registry and caches it. A
' validation run calls StartValidationLog first and uses the returned ID as BatchID for
' InsertValidationEvent and StopValidationLog. Each event ID from InsertValidationEvent goes to
' UpdateValidationAction. Database exceptions are caught and reported through a ByRef error
' string, a log entry or a neutral return value.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text
Imports Microsoft.Win32

Friend Class CDb
    ''' <summary>
    ''' Certificate-type values stored in UserCertificates.CertificateType. The queries below match
    ''' rows on these exact strings, so changing a value silently drops rows from their results.
    ''' Card certificates appear under two names, and only the FICAM-mode queries look for the
    ''' second one.
    ''' </summary>
    Public Const VELOCITY_PIV_CERT_TYPE As String = "PIVAuthenticationCert"
    Public Const VELOCITY_CARD_CERT_TYPE As String = "CardAuthCert"
    Public Const VELOCITY_CARD_AUTH_CERT_TYPE As String = "CardAuthenticationCert"
    ''' <summary>
    ''' State strings for UserCertificates.FICAMState. SaveCredentialCertificateLog writes "valid"
    ''' or "invalid" into its log, and InsertValidationEvent compares a result against "valid" to
    ''' decide whether to skip writing. The FICAM queries use a hard-coded 'revoked' literal rather
    ''' than this constant.
    ''' </summary>
    Public Const VELOCITY_FICAM_STATE_disabled As String = "disabled"
    Public Const VELOCITY_FICAM_STATE_suspended As String = "suspended"
    Public Const VELOCITY_FICAM_STATE_revoked As String = "revoked"
    Public Const VELOCITY_FICAM_STATE_valid As String = "valid"
    Public Const VELOCITY_FICAM_STATE_invalid As String = "invalid"

    ''' <summary>
    ''' OleDb connection string used by every MyData-based query; only the five-argument constructor
    ''' sets it.
    ''' </summary>
    Private m_strConn As String = ""
    ''' <summary>
    ''' Application role name passed to MyData along with its password. GetConnString fills in a
    ''' default only while this is still empty.
    ''' </summary>
    Friend m_strAppRole As String = ""
    ''' <summary>
    ''' Cache for the SqlClient connection string built by GetConnString. It stays empty until a
    ''' build produces a string, so a failed build is retried on the next call.
    ''' </summary>
    Private m_strConnVelDB = ""
    Public m_strAppRolePassword As String = ""
    ''' <summary>
    ''' Prefixed to table names as name..Table in the OleDb queries. GetConnString fills it from the
    ''' registry only when it is empty.
    ''' </summary>
    Public m_strDbName As String = ""
    Public m_strSqlServerName As String = ""
    Public m_dbModeIsSet As Boolean = False
    ''' <summary>
    ''' Last result of GetVelocityDBMode; that method returns this value unchanged when its query
    ''' fails.
    ''' </summary>
    Public m_dbModeValue As Boolean = False

    ''' <summary>
    ''' Takes all connection settings from the caller and does not read the registry. A later
    ''' SqlClient call still runs GetConnString, which fills in any of these fields left empty.
    ''' </summary>
    Public Sub New(ByVal strConn As String, ByVal strAppRole As String, ByVal strAppRolePassword As String, ByVal strDbName As String, ByVal strSqlServerName As String)
        MyBase.New()
        m_strConn = strConn
        m_strAppRole = strAppRole
        m_strAppRolePassword = strAppRolePassword
        m_strDbName = strDbName
        m_strSqlServerName = strSqlServerName
    End Sub

    ''' <summary>
    ''' Builds the SqlClient connection string at once, so the database name, server name, role and
    ''' role password come from the registry. On this path m_strConn stays empty.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        GetConnString()
    End Sub

    ''' <summary>
    ''' Pairs a credential's ID with its host description, as returned by the credential queries
    ''' below.
    ''' </summary>
    Class CCredentialData
        Public Sub New(ByVal intId As Integer, ByVal strHostDescription As String)
            m_intId = intId
            m_strHostDescription = strHostDescription
        End Sub
        Public m_intId As Integer
        Public m_strHostDescription As String = ""
    End Class

    ''' <summary>
    ''' Inserts one row into PSGUserCredentialCertificateLog recording a certificate check for a
    ''' user. The message type is mapped to a text value, and any other enum value leaves that text
    ''' empty. GetDate() stamps the row with the database server's clock, not the local one.
    ''' Failures come back in strError rather than being thrown.
    ''' </summary>
    Public Sub SaveCredentialCertificateLog(ByVal lngUserId As Long, ByVal strCertName As String, ByVal strCertMsg As String, ByVal eType As CCert.enCertMessageType, ByVal strCheckCertAction As String, ByVal strCheckCertError As String, ByRef strError As String)
        strError = ""
        Dim strEnumVal As String = ""
        ' mtCertError maps to the literal "error", which has no constant above; the other two
        ' cases reuse the FICAM state strings.
        Select Case eType
            Case CCert.enCertMessageType.mtCertError
                strEnumVal = "error"
            Case CCert.enCertMessageType.mtInvalidCert
                strEnumVal = VELOCITY_FICAM_STATE_invalid
            Case CCert.enCertMessageType.mtValidCert
                strEnumVal = VELOCITY_FICAM_STATE_valid
        End Select

        ' The user ID is a Long and goes in as a number. Text values pass through
        ' MyData.SqlForString before being concatenated.
        Dim strSql As String = "INSERT INTO " & m_strDbName & "..PSGUserCredentialCertificateLog " & _
            "(HostUserId,[DateTime],CertName,CertMsg,CertMsgType,CheckCertAction, CheckCertError) " & _
            "VALUES " & _
            "(" & lngUserId & ",GetDate()," & _
            MyData.SqlForString(strCertName, False) & "," & _
            MyData.SqlForString(strCertMsg, False) & "," & _
            MyData.SqlForString(strEnumVal, True) & "," & _
            MyData.SqlForString(strCheckCertAction, True) & "," & _
            MyData.SqlForString(strCheckCertError, True) & ")"

        Try
            MyData.ExecOleDbNonQuery(strSql, m_strConn, Nothing, True, True, m_strAppRole, m_strAppRolePassword)
        Catch ex As Exception
            strError = "Exception: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Lists a user's activated, not-deactivated credentials whose description contains "PIV",
    ''' optionally excluding one description. Returns True whenever the query runs, even with no
    ''' rows; in that case arrData stays Nothing and strAllDataInfo is empty. Returns False only if
    ''' the query throws. strSql is handed back so the caller can log the exact query that ran.
    ''' </summary>
    Public Function GetActivePIVCredentials(ByVal lngUserId As Long, ByVal strIgnoreDescription As String, ByRef arrData As CCredentialData(), ByRef strAllDataInfo As String, ByRef strSql As String, ByRef strError As String) As Boolean
        arrData = Nothing
        strAllDataInfo = ""
        ' A NULL fDeactivated counts as not deactivated.
        strSql = "SELECT CredentialId,HostDescription " & _
            "FROM " & m_strDbName & "..UserCredentials " & _
            "WHERE HostUserId=" & lngUserId & " " & _
            "AND HostIsActivated=1 " & _
            "AND (fDeactivated=0 OR fDeactivated IS NULL) " & _
            "AND HostDescription LIKE '%PIV%'"

        ' An empty ignore description means nothing is excluded.
        If strIgnoreDescription <> "" Then
            strSql &= " AND HostDescription <> " & MyData.SqlForString(strIgnoreDescription, False)
        End If

        Dim ds As DataSet = Nothing
        Try
            ds = MyData.GetOleDbDataSet(strSql, m_strConn, m_strAppRole, m_strAppRolePassword)

        Catch ex As Exception
            strError = "Exception: " & ex.Message
            Return False
        End Try

        Dim col As New Collection
        Dim sb As New StringBuilder
        Dim rows As DataRowCollection = Nothing
        ' If GetRows fails, the loop is skipped and the result is treated as empty.
        If MyData.GetRows(ds, rows) Then
            For Each row As DataRow In rows
                Dim intCredId As Integer
                ' Rows whose CredentialId cannot be read as an integer are skipped entirely, so
                ' they appear neither in arrData nor in the summary.
                If MyData.GetIntDBValue(row, "CredentialId", intCredId) Then
                    Dim strHostDescription = MyData.GetDBValue(row, "HostDescription")
                    col.Add(New CCredentialData(intCredId, strHostDescription))
                    ' The separator goes before every entry except the first. With IDs 12 and 15
                    ' the summary reads id='12',HostDescription='PIV A';
                    ' id='15',HostDescription='PIV B'.
                    If col.Count > 1 Then
                        sb.Append("; ")
                    End If
                    sb.Append("id='" & intCredId & "',HostDescription='" & strHostDescription & "'")
                End If
            Next
        End If

        ' Collection indexes start at 1, so item i goes to array slot i-1. With three rows,
        ' arrData gets bounds 0 to 2.
        If col.Count > 0 Then
            ReDim arrData(col.Count - 1)
            For i As Integer = 1 To col.Count
                arrData(i - 1) = col.Item(i)
            Next
        End If
        col = Nothing
        strAllDataInfo = sb.ToString
        sb = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Same as the PIV query but without the description filter, so every activated,
    ''' not-deactivated credential of the user is listed. Each added ID is also written to the log.
    ''' </summary>
    Public Function GetAllActiveCredentials(ByVal lngUserId As Long, ByVal strIgnoreDescription As String, ByRef arrData As CCredentialData(), ByRef strAllDataInfo As String, ByRef strSql As String, ByRef strError As String) As Boolean
        arrData = Nothing
        strAllDataInfo = ""
        strSql = "SELECT CredentialId,HostDescription " & _
            "FROM " & m_strDbName & "..UserCredentials " & _
            "WHERE HostUserId=" & lngUserId & " " & _
            "AND HostIsActivated=1 " & _
            "AND (fDeactivated=0 OR fDeactivated IS NULL)"

        If strIgnoreDescription <> "" Then
            strSql &= " AND HostDescription <> " & MyData.SqlForString(strIgnoreDescription, False)
        End If

        Dim ds As DataSet = Nothing
        Try
            ds = MyData.GetOleDbDataSet(strSql, m_strConn, m_strAppRole, m_strAppRolePassword)

        Catch ex As Exception
            strError = "Exception: " & ex.Message
            Return False
        End Try

        Dim col As New Collection
        Dim sb As New StringBuilder
        Dim rows As DataRowCollection = Nothing
        If MyData.GetRows(ds, rows) Then
            For Each row As DataRow In rows
                Dim intCredId As Integer
                If MyData.GetIntDBValue(row, "CredentialId", intCredId) Then
                    Dim strHostDescription = MyData.GetDBValue(row, "HostDescription")
                    col.Add(New CCredentialData(intCredId, strHostDescription))
                    MyGlobals.LogMsg("debug: added credential id: " & intCredId, True, False)
                    If col.Count > 1 Then
                        sb.Append("; ")
                    End If
                    sb.Append("id='" & intCredId & "',HostDescription='" & strHostDescription & "'")
                End If
            Next
        End If

        If col.Count > 0 Then
            ReDim arrData(col.Count - 1)
            For i As Integer = 1 To col.Count
                arrData(i - 1) = col.Item(i)
            Next
        End If
        col = Nothing
        strAllDataInfo = sb.ToString
        sb = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Lists a user's PIV credentials that are activated but have fDeactivated=1, and that still
    ''' pass the expiration test. A credential passes if its expiration date is NULL or in the
    ''' future, or if the date has passed but HostExpirationUsed is 0 or NULL. For example, such a
    ''' credential that expired yesterday with HostExpirationUsed NULL is returned, while the same
    ''' one with HostExpirationUsed=1 is not.
    ''' </summary>
    Public Function GetInactivePIVCredentials(ByVal lngUserId As Long, ByVal strIgnoreDescription As String, ByRef arrData As CCredentialData(), ByRef strAllDataInfo As String, ByRef strSql As String, ByRef strError As String) As Boolean
        arrData = Nothing
        strAllDataInfo = ""
        strSql = "SELECT CredentialId,HostDescription " & _
        "FROM " & m_strDbName & "..UserCredentials " & _
        "WHERE HostUserId=" & lngUserId & " " & _
        "AND (HostDescription LIKE '%PIV%')" & _
        " AND (HostIsActivated=1 AND fDeactivated=1)" & _
        " AND ((HostExpirationDate > GetDate() OR HostExpirationDate IS NULL) OR (HostExpirationDate <= GetDate() AND (HostExpirationUsed=0 OR HostExpirationUsed IS NULL)))"

        If strIgnoreDescription <> "" Then
            strSql &= " AND (HostDescription <> " & MyData.SqlForString(strIgnoreDescription, False) & ")"
        End If

        Dim ds As DataSet = Nothing
        Try
            ds = MyData.GetOleDbDataSet(strSql, m_strConn, m_strAppRole, m_strAppRolePassword)

        Catch ex As Exception
            strError = "Exception: " & ex.Message
            Return False
        End Try

        Dim col As New Collection
        Dim sb As New StringBuilder
        Dim rows As DataRowCollection = Nothing
        If MyData.GetRows(ds, rows) Then
            For Each row As DataRow In rows
                Dim intCredId As Integer
                If MyData.GetIntDBValue(row, "CredentialId", intCredId) Then
                    Dim strHostDescription = MyData.GetDBValue(row, "HostDescription")
                    col.Add(New CCredentialData(intCredId, strHostDescription))
                    If col.Count > 1 Then
                        sb.Append("; ")
                    End If
                    sb.Append("id='" & intCredId & "',HostDescription='" & strHostDescription & "'")
                End If
            Next
        End If

        If col.Count > 0 Then
            ReDim arrData(col.Count - 1)
            For i As Integer = 1 To col.Count
                arrData(i - 1) = col.Item(i)
            Next
        End If
        col = Nothing
        strAllDataInfo = sb.ToString
        sb = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Same deactivated-and-expiration filter as the inactive PIV query, but for credentials of any
    ''' description.
    ''' </summary>
    Public Function GetAllInactiveCredentials(ByVal lngUserId As Long, ByVal strIgnoreDescription As String, ByRef arrData As CCredentialData(), ByRef strAllDataInfo As String, ByRef strSql As String, ByRef strError As String) As Boolean
        arrData = Nothing
        strAllDataInfo = ""
        strSql = "SELECT CredentialId,HostDescription " & _
        "FROM " & m_strDbName & "..UserCredentials " & _
        "WHERE HostUserId=" & lngUserId & _
        " AND (HostIsActivated=1 AND fDeactivated=1)" & _
        " AND ((HostExpirationDate > GetDate() OR HostExpirationDate IS NULL) OR (HostExpirationDate <= GetDate() AND (HostExpirationUsed=0 OR HostExpirationUsed IS NULL)))"

        If strIgnoreDescription <> "" Then
            strSql &= " AND (HostDescription <> " & MyData.SqlForString(strIgnoreDescription, False) & ")"
        End If

        Dim ds As DataSet = Nothing
        Try
            ds = MyData.GetOleDbDataSet(strSql, m_strConn, m_strAppRole, m_strAppRolePassword)

        Catch ex As Exception
            strError = "Exception: " & ex.Message
            Return False
        End Try

        Dim col As New Collection
        Dim sb As New StringBuilder
        Dim rows As DataRowCollection = Nothing
        If MyData.GetRows(ds, rows) Then
            For Each row As DataRow In rows
                Dim intCredId As Integer
                If MyData.GetIntDBValue(row, "CredentialId", intCredId) Then
                    Dim strHostDescription = MyData.GetDBValue(row, "HostDescription")
                    col.Add(New CCredentialData(intCredId, strHostDescription))
                    If col.Count > 1 Then
                        sb.Append("; ")
                    End If
                    sb.Append("id='" & intCredId & "',HostDescription='" & strHostDescription & "'")
                End If
            Next
        End If

        If col.Count > 0 Then
            ReDim arrData(col.Count - 1)
            For i As Integer = 1 To col.Count
                arrData(i - 1) = col.Item(i)
            Next
        End If
        col = Nothing
        strAllDataInfo = sb.ToString
        sb = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Same expiration filter, but selects activated credentials with IsRevoked=1 instead of
    ''' fDeactivated=1. fDeactivated is not checked, so a revoked credential is returned whatever
    ''' its deactivation flag.
    ''' </summary>
    Public Function GetAllSuspendedCredentials(ByVal lngUserId As Long, ByVal strIgnoreDescription As String, ByRef arrData As CCredentialData(), ByRef strAllDataInfo As String, ByRef strSql As String, ByRef strError As String) As Boolean
        arrData = Nothing
        strAllDataInfo = ""
        strSql = "SELECT CredentialId,HostDescription " & _
        "FROM " & m_strDbName & "..UserCredentials " & _
        "WHERE HostUserId=" & lngUserId & _
        " AND (HostIsActivated=1 AND IsRevoked=1)" & _
        " AND ((HostExpirationDate > GetDate() OR HostExpirationDate IS NULL) OR (HostExpirationDate <= GetDate() AND (HostExpirationUsed=0 OR HostExpirationUsed IS NULL)))"

        If strIgnoreDescription <> "" Then
            strSql &= " AND (HostDescription <> " & MyData.SqlForString(strIgnoreDescription, False) & ")"
        End If

        Dim ds As DataSet = Nothing
        Try
            ds = MyData.GetOleDbDataSet(strSql, m_strConn, m_strAppRole, m_strAppRolePassword)

        Catch ex As Exception
            strError = "Exception: " & ex.Message
            Return False
        End Try

        Dim col As New Collection
        Dim sb As New StringBuilder
        Dim rows As DataRowCollection = Nothing
        If MyData.GetRows(ds, rows) Then
            For Each row As DataRow In rows
                Dim intCredId As Integer
                If MyData.GetIntDBValue(row, "CredentialId", intCredId) Then
                    Dim strHostDescription = MyData.GetDBValue(row, "HostDescription")
                    col.Add(New CCredentialData(intCredId, strHostDescription))
                    If col.Count > 1 Then
                        sb.Append("; ")
                    End If
                    sb.Append("id='" & intCredId & "',HostDescription='" & strHostDescription & "'")
                End If
            Next
        End If

        If col.Count > 0 Then
            ReDim arrData(col.Count - 1)
            For i As Integer = 1 To col.Count
                arrData(i - 1) = col.Item(i)
            Next
        End If
        col = Nothing
        strAllDataInfo = sb.ToString
        sb = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Returns every stored certificate of the requested kind across all users, as a DataSet with
    ''' columns HostUserId, AuthCert and CertificateType. The inner join to Users drops certificates
    ''' whose user row does not exist. An unknown kind or a failed query returns Nothing with
    ''' strError set.
    ''' </summary>
    Public Function GetVelocityCredentialCertificates(ByVal eType As MyGlobals.enCheckUserCertType, ByRef strError As String) As DataSet
        strError = ""
        Dim strSql As String = ""

        Select Case eType
            Case MyGlobals.enCheckUserCertType.ctPIV
                strSql = "SELECT c.HostUserId, c.Certificate AS AuthCert, c.CertificateType FROM " & m_strDbName & "..UserCertificates c" & _
                    " JOIN " & m_strDbName & "..Users u ON c.HostUserId=u.HostUserId" & _
                    " WHERE c.Certificate IS NOT NULL AND c.CertificateType=" & MyData.SqlForString(VELOCITY_PIV_CERT_TYPE, False)
            Case MyGlobals.enCheckUserCertType.ctCardAuth
                strSql = "SELECT c.HostUserId, c.Certificate AS AuthCert, c.CertificateType FROM " & m_strDbName & "..UserCertificates c" & _
                    " JOIN " & m_strDbName & "..Users u ON c.HostUserId=u.HostUserId" & _
                    " WHERE c.Certificate IS NOT NULL AND c.CertificateType=" & MyData.SqlForString(VELOCITY_CARD_CERT_TYPE, False)
            ' "Both" means the PIV type or the first card type name only; certificates stored
            ' under the alternate card-authentication name are not matched here.
            Case MyGlobals.enCheckUserCertType.ctBoth
                strSql = "SELECT c.HostUserId, c.Certificate AS AuthCert, c.CertificateType FROM " & m_strDbName & "..UserCertificates c" & _
                    " JOIN " & m_strDbName & "..Users u ON c.HostUserId=u.HostUserId" & _
                    " WHERE c.Certificate IS NOT NULL AND (c.CertificateType=" & MyData.SqlForString(VELOCITY_PIV_CERT_TYPE, False) & _
                    " OR c.CertificateType=" & MyData.SqlForString(VELOCITY_CARD_CERT_TYPE, False) & ")"
            Case Else
                strError = "Unrecognized user cert type '" & eType.ToString
                Return Nothing
        End Select

        Dim ds As DataSet = Nothing
        Try
            ds = MyData.GetOleDbDataSet(strSql, m_strConn, m_strAppRole, m_strAppRolePassword)

        Catch ex As Exception
            strError = "Exception: " & ex.Message
            Return Nothing
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Like the previous method, but adds the user's first and last name and orders by HostUserId
    ''' so each user's certificates come back together. The global FICAM flag chooses between two
    ''' query sets. In FICAM mode, revoked certificates are excluded, both card type names are
    ''' matched, and ValidationProfileID and FICAMState are returned as well.
    ''' </summary>
    Public Function GetVelocityUserCredentialCertificates(ByVal eType As MyGlobals.enCheckUserCertType, ByRef strError As String) As DataSet
        strError = ""
        Dim strSql As String = ""
        If MyGlobals.g_VelocityFICAMMode Then
            Select Case eType
                ' An undefined type is treated as card authentication only in FICAM mode; outside
                ' it, the type falls to Case Else and Nothing is returned.
                Case MyGlobals.enCheckUserCertType.ctUNDEFINED, MyGlobals.enCheckUserCertType.ctCardAuth
                    ' c.FICAMState <> 'revoked' also drops rows whose FICAMState is NULL, because
                    ' a comparison with NULL does not evaluate to true.
                    strSql = "SELECT c.HostUserId, u.FirstName, u.LastName, c.Certificate AS AuthCert, c.CertificateType, c.ValidationProfileID, c.FICAMState FROM " & m_strDbName & "..UserCertificates c" & _
                        " JOIN " & m_strDbName & "..Users u ON c.HostUserId=u.HostUserId" & _
                        " WHERE c.FICAMState <> 'revoked' AND c.Certificate IS NOT NULL AND (c.CertificateType=" & MyData.SqlForString(VELOCITY_CARD_CERT_TYPE, False) & _
                        " OR c.CertificateType=" & MyData.SqlForString(VELOCITY_CARD_AUTH_CERT_TYPE, False) & ")" & _
                        " ORDER BY c.HostUserId"
                    Exit Select
                Case MyGlobals.enCheckUserCertType.ctPIV
                    strSql = "SELECT c.HostUserId, u.FirstName, u.LastName, c.Certificate AS AuthCert, c.CertificateType, c.ValidationProfileID, c.FICAMState FROM " & m_strDbName & "..UserCertificates c" & _
                        " JOIN " & m_strDbName & "..Users u ON c.HostUserId=u.HostUserId" & _
                        " WHERE c.FICAMState <> 'revoked' AND c.Certificate IS NOT NULL AND (c.CertificateType=" & MyData.SqlForString(VELOCITY_PIV_CERT_TYPE, False) & _
                        ")" & _
                        " ORDER BY c.HostUserId"
                    Exit Select
                Case MyGlobals.enCheckUserCertType.ctBoth
                    strSql = "SELECT c.HostUserId, u.FirstName, u.LastName, c.Certificate AS AuthCert, c.CertificateType, c.ValidationProfileID, c.FICAMState FROM " & m_strDbName & "..UserCertificates c" & _
                        " JOIN " & m_strDbName & "..Users u ON c.HostUserId=u.HostUserId" & _
                        " WHERE c.FICAMState <> 'revoked' AND c.Certificate IS NOT NULL AND (c.CertificateType=" & MyData.SqlForString(VELOCITY_CARD_CERT_TYPE, False) & _
                        " OR c.CertificateType=" & MyData.SqlForString(VELOCITY_CARD_AUTH_CERT_TYPE, False) & _
                        " OR c.CertificateType=" & MyData.SqlForString(VELOCITY_PIV_CERT_TYPE, False) & ")" & _
                        " ORDER BY c.HostUserId"
                    Exit Select
            End Select

            Dim ds2 As DataSet = Nothing
            Try
                ds2 = MyData.GetOleDbDataSet(strSql, m_strConn, m_strAppRole, m_strAppRolePassword)

            Catch ex As Exception
                strError = "Exception: " & ex.Message
                Return Nothing
            End Try

            Return ds2
        Else
            ' Outside FICAM mode the queries leave out ValidationProfileID and FICAMState, so
            ' those columns are absent from the returned DataSet. They match only the PIV type and
            ' the first card type name.
            Select Case eType
                Case MyGlobals.enCheckUserCertType.ctPIV
                    strSql = "SELECT c.HostUserId, u.FirstName, u.LastName, c.Certificate AS AuthCert, c.CertificateType FROM " & m_strDbName & "..UserCertificates c" & _
                        " JOIN " & m_strDbName & "..Users u ON c.HostUserId=u.HostUserId" & _
                        " WHERE c.Certificate IS NOT NULL AND c.CertificateType=" & MyData.SqlForString(VELOCITY_PIV_CERT_TYPE, False) & _
                        " ORDER BY c.HostUserId"
                    Exit Select
                Case MyGlobals.enCheckUserCertType.ctCardAuth
                    strSql = "SELECT c.HostUserId, u.FirstName, u.LastName, c.Certificate AS AuthCert, c.CertificateType FROM " & m_strDbName & "..UserCertificates c" & _
                        " JOIN " & m_strDbName & "..Users u ON c.HostUserId=u.HostUserId" & _
                        " WHERE c.Certificate IS NOT NULL AND c.CertificateType=" & MyData.SqlForString(VELOCITY_CARD_CERT_TYPE, False) & _
                        " ORDER BY c.HostUserId"
                    Exit Select
                Case MyGlobals.enCheckUserCertType.ctBoth
                    strSql = "SELECT c.HostUserId, u.FirstName, u.LastName, c.Certificate AS AuthCert, c.CertificateType FROM " & m_strDbName & "..UserCertificates c" & _
                        " JOIN " & m_strDbName & "..Users u ON c.HostUserId=u.HostUserId" & _
                        " WHERE c.Certificate IS NOT NULL AND (c.CertificateType=" & MyData.SqlForString(VELOCITY_PIV_CERT_TYPE, False) & _
                        " OR c.CertificateType=" & MyData.SqlForString(VELOCITY_CARD_CERT_TYPE, False) & ")" & _
                        " ORDER BY c.HostUserId"
                    Exit Select
                Case Else
                    strError = "Unrecognized user cert type '" & eType.ToString
                    Return Nothing
            End Select

            Dim ds As DataSet = Nothing
            Try
                ds = MyData.GetOleDbDataSet(strSql, m_strConn, m_strAppRole, m_strAppRolePassword)

            Catch ex As Exception
                strError = "Exception: " & ex.Message
                Return Nothing
            End Try

            Return ds
        End If
    End Function

    ''' <summary>
    ''' Lists all certificates not marked revoked, with their Uuid. The table name has no database
    ''' prefix, so it resolves in whichever database m_strConn's connection opens by default. Rows
    ''' with a NULL FICAMState are excluded by the &lt;&gt; comparison.
    ''' </summary>
    Public Function GetVelcocityCertificates(ByRef strError As String) As DataSet
        strError = ""
        Dim strSql As String = "SELECT [HostUserId], [CertificateType], [Certificate], [Uuid] FROM [UserCertificates] WHERE [FICAMState] <> 'revoked'"

        Dim ds As DataSet = Nothing
        Try
            ds = MyData.GetOleDbDataSet(strSql, m_strConn, m_strAppRole, m_strAppRolePassword)
        Catch ex As Exception
            strError = "Exception: " & ex.Message
            Return Nothing
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Checks whether the service row named in the query is marked installed. The result is stored
    ''' in m_dbModeValue, so on a failed query the method returns whatever that field last held, or
    ''' False if it was never set.
    ''' </summary>
    Public Function GetVelocityDBMode(ByRef strError As String) As Boolean
        Using connection As New SqlConnection(GetConnString)
            Dim command As SqlCommand
            command = New SqlCommand("SELECT Count(*) FROM [VelocityServices] Where [ServiceName] = 'Velocity Cert Check Service' and [Installed] = 1", connection)
            Try
                connection.Open()
                ' Convert.ToBoolean on the integer count gives True for any nonzero count; for
                ' example, two matching rows still yield True.
                m_dbModeValue = Convert.ToBoolean(command.ExecuteScalar)
                connection.Close()
            Catch E As Exception
                strError = "Exception in GetVelocityDBMode: " & E.Message
            End Try
        End Using
        Return m_dbModeValue
    End Function

    ''' <summary>
    ''' Reads whether the FICAMEnabled property is on: True when at least one MiscProperties row has
    ''' that name and value 1. Returns False when no row matches or when the query fails, in which
    ''' case the exception text goes to strError.
    ''' </summary>
    Public Function GetFICAMMode(ByRef strError As String) As Boolean
        Dim bResult As Boolean = False
        strError = ""
        Using connection As New SqlConnection(GetConnString)
            Dim command As SqlCommand
            command = New SqlCommand("SELECT Count(*) FROM [MiscProperties] Where [Name] = 'FICAMEnabled' and [Value] = 1", connection)
            Try
                connection.Open()
                bResult = Convert.ToBoolean(command.ExecuteScalar)
            Catch E As Exception
                strError = "Exception in GetFICAMMode: " & E.Message
            End Try
        End Using
        Return bResult
    End Function

    ''' <summary>
    ''' Builds the SqlClient connection string once and caches it. Each setting is read from the
    ''' native SOFTWARE key first and from the Wow6432Node key second. The string is assembled from
    ''' these registry values. The member fields for server, database, role and role password are
    ''' filled only when the caller left them empty. Pooling is off, so each method's Using block
    ''' opens and closes a real connection.
    ''' </summary>
    Private Function GetConnString() As String
        If m_strConnVelDB <> "" Then
            Return (m_strConnVelDB)
        End If
        Dim _ServerName As String = ""
        Dim _DatabaseName As String = ""
        Dim _DBSQLServerStartTimeout As String = ""
        Dim _DBConnString As String = ""
        Try

            ' Registry.GetValue returns Nothing when the key is missing, and VB treats Nothing as
            ' equal to "", so a missing key also triggers the Wow6432Node fallback.
            _ServerName = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database", "ServerName", "")
            If _ServerName = "" Then
                _ServerName = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database", "ServerName", "")
            End If
            If m_strSqlServerName = "" Then          'determined by an external input, overrides the registry
                m_strSqlServerName = _ServerName
            End If

            _DatabaseName = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database", "Database", "")
            If _DatabaseName = "" Then
                _DatabaseName = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database", "Database", "")
            End If
            If m_strDbName = "" Then            'determined by an external input, overrides the registry
                m_strDbName = _DatabaseName
            End If

            ' The first read defaults to "15" when the key exists but the value is missing, so the
            ' fallback runs only when the key itself is missing.
            _DBSQLServerStartTimeout = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database", "SQLServerStartTimout", "15")
            If _DBSQLServerStartTimeout = "" Then
                _DBSQLServerStartTimeout = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database", "SQLServerStartTimout", "")
            End If

            ' Default role name, used when none was supplied.
            If m_strAppRole = "" Then
                m_strAppRole = "Velocity Users"
            End If

            ' The registry value is passed through EncryptString with True before it is stored.
            ' The Wow6432Node read runs only when the first result is empty.
            If m_strAppRolePassword = "" Then
                m_strAppRolePassword = EncryptString(CType(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Client", "ApplicationRole", ""), String), True)
            End If
            If m_strAppRolePassword = "" Then
                m_strAppRolePassword = EncryptString(CType(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Client", "ApplicationRole", ""), String), True)
            End If

            ' Trusted_Connection uses the process's Windows identity; the application role is not
            ' applied on this SqlClient path.
            _DBConnString = "Server=" & _ServerName & ";Database=" & _DatabaseName & ";Trusted_Connection=yes"
            _DBConnString = _DBConnString & ";Connect Timeout=" & _DBSQLServerStartTimeout & ";Pooling=False"
        Catch ex As Exception
            LogMsg("Exception in GetConnString: " & ex.Message, True, False)
        End Try
        ' If an exception occurs before the string is assembled, an empty string is cached and
        ' returned, so the next call rebuilds it.
        m_strConnVelDB = _DBConnString
        GetConnString = _DBConnString
    End Function

    ''' <summary>
    ''' Reads one configuration value for an application/property pair. Rows for the given card
    ''' profile and for the profile-0 default both match, and ORDER BY CardProfileID DESC puts the
    ''' specific one first. ExecuteScalar returns only that first value. For example, with rows for
    ''' profiles 0 and 5, asking for 5 returns profile 5's value, and asking for 3 returns profile
    ''' 0's. Failures are logged and the empty string is returned.
    ''' </summary>
    Public Function GetVelocityDBSetting(ByVal sApplication As String, ByVal sProperty As String, Optional ByVal CardProfileID As Integer = 0) As String
        Dim strReturnString As String = ""
        Using connection As New SqlConnection(GetConnString)
            Dim command As SqlCommand
            ' CardProfileID is an Integer, so it is concatenated as a number, while the two text
            ' inputs are sent as parameters.
            command = New SqlCommand("SELECT [Value] FROM [PIVCertCheckingServiceConfig] WHERE [Application] = @Application AND [Property] = @Property AND (CardProfileID = " & CardProfileID & " OR CardProfileID = 0) Order By CardProfileID DESC", connection)
            command.Parameters.Add("@Application", SqlDbType.NVarChar)
            ' If(sApplication, "") substitutes an empty string for a Nothing argument.
            command.Parameters("@Application").Value = If(sApplication, "")
            command.Parameters.Add("@Property", SqlDbType.NVarChar)
            command.Parameters("@Property").Value = If(sProperty, "")
            Try
                connection.Open()
                strReturnString = command.ExecuteScalar
                connection.Close()
            Catch E As Exception
                LogMsg("Exception in GetVelocityDBSetting: " & E.Message, True, False)
            End Try
        End Using
        Return strReturnString
    End Function

    ''' <summary>
    ''' Returns the most recent StartTime among FICAMValidationConfigurationLog rows of Type '2'. It
    ''' sorts newest first and takes the first value. If the query fails, the error is logged and
    ''' the default Date value is returned.
    ''' </summary>
    Public Function GetLastCertCheckStartTime() As Date
        Dim dtm As Date = New Date
        Using connection As New SqlConnection(GetConnString)
            Dim command As SqlCommand
            command = New SqlCommand("SELECT [StartTime] FROM [FICAMValidationConfigurationLog] WHERE [Type] = '2' Order By StartTime DESC", connection)
            Try
                connection.Open()
                dtm = command.ExecuteScalar
                connection.Close()
            Catch E As Exception
                LogMsg("Exception in GetVelocityDBSetting: " & E.Message, True, False)
            End Try
        End Using
        Return dtm
    End Function

    ''' <summary>
    ''' Returns the Uuid of the first certificate row found for the user. The query has no ORDER BY,
    ''' so when a user has several certificates, which one comes first is not fixed. Failures go to
    ''' strError and leave the empty string as the result.
    ''' </summary>
    Public Function GetVelocityUUIDForHostUserID(ByVal huid As Integer, ByRef strError As String) As String
        Dim strReturnString As String = ""
        Using connection As New SqlConnection(GetConnString)
            Dim command As SqlCommand
            ' huid is an Integer, concatenated into the query as a number.
            command = New SqlCommand("SELECT [Uuid] FROM [UserCertificates] WHERE [HostUserId] = " & huid, connection)
            Try
                connection.Open()
                strReturnString = command.ExecuteScalar
                connection.Close()
            Catch E As Exception
                strError = "Exception in GetVelocityDBSetting: " & E.Message
            End Try
        End Using
        Return strReturnString
    End Function

    ''' <summary>
    ''' Turns a chain-policy flag mask into readable names joined by " | ". Each bit that is set
    ''' appends its name plus the separator, and the trailing separator is cut at the end. For
    ''' example, &amp;H11 gives "IgnoreNotTimeValid | AllowUnknownCertificateAuthority", and &amp;H0
    ''' gives "NoFlags". Bits above &amp;H800 are ignored.
    ''' </summary>
    Private Function getCPVFlagsInUse(ByVal flags As Integer) As String
        Const OCPPF_IGNORE_NOT_TIME_VALID = &H1
        Const OCPPF_IGNORE_CTL_NOT_TIME_VALID = &H2
        Const OCPPF_IGNORE_NOT_TIME_NESTED = &H4
        Const OCPPF_IGNORE_INVALID_BASIC_CONSTRAINTS = &H8
        Const OCPPF_ALLOW_UNKNOWN_CA = &H10
        Const OCPPF_IGNORE_WRONG_USAGE = &H20
        Const OCPPF_IGNORE_INVALID_NAME = &H40
        Const OCCPF_IGNORE_INVALID_POLICY = &H80
        Const OCPPF_IGNORE_END_REV_UNKNOWN = &H100
        Const OCPPF_IGNORE_CTL_SIGNER_REV_UNKNOWN = &H200
        Const OCPPF_IGNORE_CA_REV_UNKNOWN = &H400
        Const OCPPF_IGNORE_ROOT_REV_UNKNOWN = &H800

        Dim strFlags As String = ""

        strFlags &= IIf((flags And OCPPF_IGNORE_NOT_TIME_VALID) = OCPPF_IGNORE_NOT_TIME_VALID, "IgnoreNotTimeValid | ", "")
        strFlags &= IIf((flags And OCPPF_IGNORE_CTL_NOT_TIME_VALID) = OCPPF_IGNORE_CTL_NOT_TIME_VALID, "IgnoreCtlNotTimeValid | ", "")
        strFlags &= IIf((flags And OCPPF_IGNORE_NOT_TIME_NESTED) = OCPPF_IGNORE_NOT_TIME_NESTED, "IgnoreNotTimeNested | ", "")
        strFlags &= IIf((flags And OCPPF_IGNORE_INVALID_BASIC_CONSTRAINTS) = OCPPF_IGNORE_INVALID_BASIC_CONSTRAINTS, "IgnoreInvalidBasicConstraints | ", "")
        strFlags &= IIf((flags And OCPPF_ALLOW_UNKNOWN_CA) = OCPPF_ALLOW_UNKNOWN_CA, "AllowUnknownCertificateAuthority | ", "")
        strFlags &= IIf((flags And OCPPF_IGNORE_WRONG_USAGE) = OCPPF_IGNORE_WRONG_USAGE, "IgnoreWrongUsage | ", "")
        strFlags &= IIf((flags And OCPPF_IGNORE_INVALID_NAME) = OCPPF_IGNORE_INVALID_NAME, "IgnoreInvalidName | ", "")
        strFlags &= IIf((flags And OCCPF_IGNORE_INVALID_POLICY) = OCCPF_IGNORE_INVALID_POLICY, "IgnoreInvalidPolicy | ", "")
        strFlags &= IIf((flags And OCPPF_IGNORE_END_REV_UNKNOWN) = OCPPF_IGNORE_END_REV_UNKNOWN, "IgnoreEndRevocationUnknown | ", "")
        strFlags &= IIf((flags And OCPPF_IGNORE_CTL_SIGNER_REV_UNKNOWN) = OCPPF_IGNORE_CTL_SIGNER_REV_UNKNOWN, "IgnoreCtlSignerRevocationUnknown | ", "")
        strFlags &= IIf((flags And OCPPF_IGNORE_CA_REV_UNKNOWN) = OCPPF_IGNORE_CA_REV_UNKNOWN, "IgnoreCertificateAuthorityRevocationUnknown | ", "")
        strFlags &= IIf((flags And OCPPF_IGNORE_ROOT_REV_UNKNOWN) = OCPPF_IGNORE_ROOT_REV_UNKNOWN, "IgnoreRootRevocationUnknown | ", "")
        ' An empty string here means none of the listed bits was set.
        If strFlags = "" Then
            getCPVFlagsInUse = "NoFlags"
        Else
            ' Left removes the final " | " (three characters) left by the last matched name.
            getCPVFlagsInUse = Left(strFlags, Len(strFlags) - 3)
        End If
    End Function

    ''' <summary>
    ''' Opens a validation batch and returns its new identity, or 0 when the insert fails. It
    ''' inserts a FICAMValidationConfigurationLog row with the current local time, the configuration
    ''' summary from GetConfigDataInfo and the PCV validation type. SCOPE_IDENTITY in the same batch
    ''' returns the ID from this insert, not one created by a trigger. The returned ID is the
    ''' BatchID that InsertValidationEvent and StopValidationLog expect.
    ''' </summary>
    Public Function StartValidationLog(ByVal CardProfileID As Integer, ByVal sOperator As String, ByVal sWorkstation As String) As Integer
        Dim Result As Integer = 0
        Dim insertSQL As String =
                "INSERT INTO [FICAMValidationConfigurationLog] (CardProfileID, StartTime, ConfigurationData, Type, Operator, Workstation) " &
                "VALUES (@CardProfileID, @StartTime, @ConfigurationData, @Type, @Operator, @Workstation); " &
                "Select SCOPE_IDENTITY();"
        Using connection As New SqlConnection(GetConnString)
            Dim command As SqlCommand
            command = New SqlCommand(insertSQL, connection)
            command.Parameters.Add("@CardProfileID", SqlDbType.Int)
            command.Parameters("@CardProfileID").Value = CardProfileID
            command.Parameters.Add("@StartTime", SqlDbType.DateTime)
            command.Parameters("@StartTime").Value = DateTime.Now()
            command.Parameters.Add("@ConfigurationData", SqlDbType.NVarChar)
            ' GetConfigDataInfo runs three more queries here, each on its own connection, before
            ' this connection is opened.
            command.Parameters("@ConfigurationData").Value = GetConfigDataInfo()
            command.Parameters.Add("@Type", SqlDbType.TinyInt)
            command.Parameters("@Type").Value = enValidationType.PCVValidation
            command.Parameters.Add("@Operator", SqlDbType.NVarChar)
            command.Parameters("@Operator").Value = sOperator
            command.Parameters.Add("@Workstation", SqlDbType.NVarChar)
            command.Parameters("@Workstation").Value = sWorkstation
            Try
                connection.Open()
                ' SCOPE_IDENTITY comes back as a decimal, hence the conversion to Int32.
                Result = Convert.ToInt32(command.ExecuteScalar)
            Catch E As Exception
                Log("Exception in StartValidationLog: " & E.Message, enLogIndent.None)
            End Try
            connection.Close()
        End Using
        ' Logged after the connection closes, so a failed insert shows up here as NewID=0.
        Log("StartValidationLog: Inserting into FICAMValidationConfigurationLog for CardProfileID=" & CardProfileID & " for Operator=" & sOperator & " on Workstation=" & sWorkstation & " returned NewID=" & Result, enLogIndent.None)
        Return Result
    End Function

    ''' <summary>
    ''' Closes a batch by stamping EndTime on its FICAMValidationConfigurationLog row. The time is
    ''' taken and logged before the update runs, so the log shows the intended time even if the
    ''' update fails. A BatchID that matches no row changes nothing.
    ''' </summary>
    Public Sub StopValidationLog(ByVal BatchID As Integer)
        Dim dtEndTime As DateTime = DateTime.Now()
        Log("StopValidationLog: Updating FICAMValidationConfigurationLog.EndTime=" & dtEndTime.ToString & " for FICAMValidationConfigurationID=" & BatchID, enLogIndent.None)
        Dim updateSQL As String =
                "UPDATE [FICAMValidationConfigurationLog] SET EndTime=@EndTime " &
                "WHERE FICAMValidationConfigurationID=" & BatchID & " ;"
        Using connection As New SqlConnection(GetConnString)
            Dim command As SqlCommand
            command = New SqlCommand(updateSQL, connection)
            command.Parameters.Add("@EndTime", SqlDbType.DateTime)
            command.Parameters("@EndTime").Value = dtEndTime
            Try
                connection.Open()
                command.ExecuteNonQuery()
            Catch E As Exception
                Log("Exception in StartVlaidationLog: " & E.Message, enLogIndent.None)
            End Try
            connection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Records the action taken for one validation event, using the ID returned by
    ''' InsertValidationEvent. A LogID that matches no row updates nothing and raises no error.
    ''' </summary>
    Public Sub UpdateValidationAction(ByVal LogID As Integer, ByVal Action As String)
        Log("UpdateValidationAction: Updating FICAMValidationLog.ActionTaken=" & Action & " for FICAMValidationID=" & LogID, enLogIndent.Increase)
        Dim updateSQL As String =
                "UPDATE [FICAMValidationLog] SET ActionTaken=@ActionTaken " &
                "WHERE FICAMValidationID=" & LogID & " ;"
        Using connection As New SqlConnection(GetConnString)
            Dim command As SqlCommand
            command = New SqlCommand(updateSQL, connection)
            command.Parameters.Add("@ActionTaken", SqlDbType.NVarChar)
            command.Parameters("@ActionTaken").Value = Action
            Try
                connection.Open()
                command.ExecuteNonQuery()
            Catch E As Exception
                Log("Exception in UpdateValidationAction: " & E.Message, enLogIndent.None)
            End Try
            connection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Sets the FICAM state on every certificate row of the user, not on a single certificate,
    ''' because the WHERE clause matches only on HostUserID.
    ''' </summary>
    Public Sub UpdateFICAMState(ByVal HostUserID As Integer, ByVal sState As String)
        Log("UpdateValidationAction: Updating UserCertificates.FICAMState=" & sState & " for HostUserID=" & HostUserID, enLogIndent.Increase)
        Dim updateSQL As String =
                "UPDATE [UserCertificates] SET FICAMState=@FICAMState " &
                "WHERE HostUserID=" & HostUserID & " ;"
        Using connection As New SqlConnection(GetConnString)
            Dim command As SqlCommand
            command = New SqlCommand(updateSQL, connection)
            command.Parameters.Add("@FICAMState", SqlDbType.NVarChar)
            command.Parameters("@FICAMState").Value = sState
            Try
                connection.Open()
                command.ExecuteNonQuery()
            Catch E As Exception
                Log("Exception in UpdateFICAMState: " & E.Message, enLogIndent.None)
            End Try
            connection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Adds one event row under batch BatchID and returns its identity. When successful validations
    ''' are not being logged and sResult is "valid", nothing is written and 0 is returned. 0 is also
    ''' returned when the insert fails, because Result keeps its default value.
    ''' </summary>
    Public Function InsertValidationEvent(ByVal BatchID As Integer, ByVal sValidatorName As String, ByVal sOption As String, ByVal sResult As String, ByVal sDescription As String, ByVal sUuid As String) As Integer
        Dim Result As Integer
        ' Both conditions must hold to skip the insert: results other than "valid" are written
        ' regardless of the flag, and valid ones are written when the global flag is on.
        If g_frtcLogSuccessfulValidations = False And sResult = VELOCITY_FICAM_STATE_valid Then
            Return 0
        End If
        Dim insertSQL As String =
                "INSERT INTO [FICAMValidationLog] ([FICAMValidationConfigurationID], [ValidatorName], [Option], [Result], [Description], [Uuid]) " &
                "VALUES (@FICAMValidationConfigurationID, @ValidatorName, @Option, @Result, @Description, @Uuid); Select SCOPE_IDENTITY();"
        Using connection As New SqlConnection(GetConnString)
            Dim command As SqlCommand
            command = New SqlCommand(insertSQL, connection)
            command.Parameters.Add("@FICAMValidationConfigurationID", SqlDbType.Int)
            command.Parameters("@FICAMValidationConfigurationID").Value = BatchID
            command.Parameters.Add("@ValidatorName", SqlDbType.NVarChar)
            command.Parameters("@ValidatorName").Value = sValidatorName
            command.Parameters.Add("@Option", SqlDbType.NVarChar)
            command.Parameters("@Option").Value = sOption
            command.Parameters.Add("@Result", SqlDbType.NVarChar)
            command.Parameters("@Result").Value = sResult
            command.Parameters.Add("@Description", SqlDbType.NVarChar)
            command.Parameters("@Description").Value = sDescription
            command.Parameters.Add("@Uuid", SqlDbType.NVarChar)
            command.Parameters("@Uuid").Value = sUuid
            Try
                connection.Open()
                Result = Convert.ToInt32(command.ExecuteScalar)
            Catch E As Exception
                Log("Exception in InsertValidationEvent: " & E.Message, enLogIndent.None)
            End Try
            connection.Close()
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Builds the multi-line configuration summary stored with each batch. It contains the two
    ''' chaining settings and the CPV flag names, each read as a profile-0 setting. The flags value
    ''' goes through CInt; for example, a stored "17" becomes &amp;H11 and reads as
    ''' "IgnoreNotTimeValid | AllowUnknownCertificateAuthority".
    ''' </summary>
    Private Function GetConfigDataInfo() As String
        Dim sData As String = ""
        sData = sData & "strict AKID-SKID chaining=" & GetVelocityDBSetting("FRTCValidationOptions ", "UseStrictAKIDSKIDChaining", 0) & Environment.NewLine
        sData = sData & "strict name chaining=" & GetVelocityDBSetting("FRTCValidationOptions ", "UseStrictNameChaining", 0) & Environment.NewLine
        sData = sData & "CPVFlags= " & getCPVFlagsInUse(CInt(GetVelocityDBSetting("FRTCValidationOptions ", "CPVFlags", 0)))
        Return sData
    End Function

End Class
