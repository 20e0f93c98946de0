' Resolves card holders in a SQL Server access-control database by matching user-defined field
' (UDF) values, and stores photos and authentication certificates against a user. It also reads
' credentials, person groups and door-group assignments, and reads and writes service settings.
' Most queries are built as text and run through shared helpers (GetOleDbDataSet,
' ExecOleDbNonQuery), which receive m_strConn plus the application role name and password held in
' the fields. SavePrimaryPhoto instead opens its own connection from GetConnString and runs
' sp_setAppRole itself. With the parameterless constructor, GetConnectionString builds m_strConn
' from registry values and fills the server, database and role fields that are still empty. Most
' lookups report through ByRef outputs, a Boolean result and an error text.
Imports System.Text
Imports VelocityCertCheck
Imports VelocityCertCheck.CertCheck
Imports CertSdk
Imports VelocityCertCheck.BaseLog
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports Microsoft.Win32

Public Class EnrollmentDatabase

   Public Const AUTH_CERT_IMPORT_LOG_TABLE As String = "PSG_Log_AuthCertImport"

   ''' <summary>
   ''' Connection string handed to the helpers and to the plain SqlConnection objects in this class;
   ''' SavePrimaryPhoto does not use it and builds its own string from GetConnString instead.
   ''' </summary>
   Private m_strConn As String = ""
   ''' <summary>
   ''' Role name passed with each helper query; GetConnectionString puts in a fixed default name
   ''' when this is still empty.
   ''' </summary>
   Public m_strAppRole As String = ""
   ''' <summary>
   ''' Passed to the helpers alongside m_strAppRole; when GetConnectionString reads it from the
   ''' registry, the value is run through CConfig.EncryptString before it is stored here.
   ''' </summary>
   Public m_strAppRolePassword As String = ""
   ''' <summary>
   ''' Prefixes every table in the text-built queries as "name..Table", so it must be set before any
   ''' of those run. The mode and settings methods use bare table names instead and rely on the
   ''' Database in the connection string.
   ''' </summary>
   Public m_strDbName As String = ""
   Public m_strSqlServerName As String = ""
   Public m_intCredentialTemplateId As Integer = -1
   Public m_intPivICredentialTemplateId As Integer = -1

    ''' <summary>
    ''' Takes every value as given and reads nothing from the registry, so the connection string,
    ''' role and password must already be usable.
    ''' </summary>
    Sub New(strConn As String, strAppRole As String, strAppRolePassword As String, strDbName As String,
            strSqlServerName As String, intCredentialTemplateId As Integer, intPivICredentialTemplateId As Integer)
       m_strConn = strConn
        m_strAppRole = strAppRole
        m_strAppRolePassword = strAppRolePassword
        m_strDbName = strDbName
        m_strSqlServerName = strSqlServerName
        m_intCredentialTemplateId = intCredentialTemplateId
        m_intPivICredentialTemplateId = intPivICredentialTemplateId
    End Sub

   ''' <summary>
   ''' Runs while every field still has its default, so GetConnectionString fills the server,
   ''' database, role and password from the registry.
   ''' </summary>
   Sub New()
      m_strConn = GetConnectionString()
   End Sub

   ''' <summary>
   ''' This is a SqlClient connection string built from the member server and database names.
   ''' Pooling is off here and in the registry-built string, so each open starts a new session
   ''' before sp_setAppRole runs on it.
   ''' </summary>
   Function GetConnString() As String
      Return "Server=" & m_strSqlServerName & ";Database=" & m_strDbName & ";Trusted_Connection=yes" &
         ";Connect Timeout=15;Pooling=False"
   End Function

   ''' <summary>
   ''' Builds one LEFT JOIN per UDF entry, aliased udf1..udfN, and requires all values to match.
   ''' Example: entries for fields 5 and 7 give udf1 joined on FieldNo=5 and udf2 on FieldNo=7, then
   ''' WHERE udf1.value=... AND udf2.value=.... Because WHERE tests the joined columns, a user
   ''' missing any of the fields drops out just as with an inner join.
   ''' </summary>
   Function OLD_GetFascnVelocityUserId(arrUdfs() As CConfig.CFascnUDF, ByRef lngUserId As Long,
                                       ByRef strName As String, ByRef strDbError As String) As Boolean
      strDbError = ""
      lngUserId = -1
      strName = ""
      If arrUdfs Is Nothing Then Return False

      Dim objSb As New StringBuilder
      Dim objSb2 As New StringBuilder
      Dim lngUdfIndex As Long

      For lngUdfIndex = 0 To UBound(arrUdfs)
         Dim objUdf As CConfig.CFascnUDF = arrUdfs(lngUdfIndex)

         Dim lngUdfNo As Long = lngUdfIndex + 1
         Dim strTable As String = "udf" & lngUdfNo
         objSb.Append("LEFT JOIN " & m_strDbName & "..UserDefinedFields " & strTable & " ON " &
            "(" & strTable & ".UserID=u.HostUserId AND " &
            strTable & ".FieldNo=" & objUdf.m_lngUdf & ")")
         ' The separator goes before every condition except the first, so N entries yield N-1
         ' ANDs.
         If lngUdfIndex <> 0 Then objSb2.Append(" AND ")
         objSb2.Append(strTable & ".value=" & SqlForString(objUdf.m_strValue, False))
      Next

      Dim strCmd As String = "SELECT u.HostUserId, u.FirstName, u.LastName " &
         "FROM " & m_strDbName & "..Users u " & objSb.ToString() & " WHERE " & objSb2.ToString()
      objSb = Nothing
      objSb2 = Nothing

      ' A helper failure is caught through Err instead of an exception; the handler is reset
      ' before any result is read.
      On Error Resume Next
      Dim objDs As DataSet = GetOleDbDataSet(strCmd, m_strConn, m_strAppRole, m_strAppRolePassword)
      If Err.Number <> 0 Then
         strDbError = "Error connecting to database; #" & Err.Number & ", " & Err.Description
         Return False
      End If
      On Error GoTo 0

      Dim objDr As DataRow = Nothing
      ' Only the first returned row is used, and the query has no ORDER BY, so when several users
      ' share the values, which one is returned is up to the server.
      If GetFirstRow(objDs, objDr, 0) Then
         ' A missing row and an unreadable HostUserId both return False with strDbError left
         ' empty; only a connection failure sets the text.
         If GetLongDBValue(objDr, "HostUserId", lngUserId) Then
            strName = Trim(GetDBValue(objDr, "FirstName") & " " & GetDBValue(objDr, "LastName"))
            objDr = Nothing
            objDs = Nothing
            Return True
         End If
      End If

      objDr = Nothing
      objDs = Nothing
      Return False
   End Function

   ''' <summary>
   ''' Reads every UDF definition, ordered by FieldNo, into Caption/number pairs. Any failure is
   ''' logged and ends the read, and the method returns the items gathered so far, so the result is
   ''' never Nothing but may be empty or partial.
   ''' </summary>
   Public Function GetAvailableUDF() As List(Of singleUDF)
      Dim returnList As New List(Of singleUDF)
      Using conn = New SqlConnection(m_strConn)
         Dim selectCmd As New SqlCommand("SELECT * FROM [UserDefinedFieldSetup] order by FieldNo", conn)
         Try
               conn.Open()

               Dim rdr = selectCmd.ExecuteReader()
               If rdr.HasRows Then
                  While rdr.Read()
                     Dim newUDF As New singleUDF
                     newUDF.udfName = rdr("Caption")
                     ' FieldNo goes through its string form; a value that does not parse throws
                     ' into the Catch and stops the loop.
                     newUDF.udfNumber = Convert.ToInt32(rdr("FieldNo").ToString)
                     returnList.Add(newUDF)
                  End While
               End If
               rdr.Close()
               conn.Close()
         Catch ex As Exception
               WriteToLog("Exception in GetFICAMMode: " & ex.Message, True)
         End Try
      End Using
      Return returnList
   End Function

    ''' <summary>
    ''' Caption and field number of one UDF definition; ToString gives "Badge (3)" for caption Badge
    ''' and number 3.
    ''' </summary>
    Public Class singleUDF
        Public udfName As String
        Public udfNumber As Integer

        Public Overrides Function ToString() As String
            Return udfName & " (" & udfNumber.ToString() & ")"
        End Function
    End Class


   ''' <summary>
   ''' Single-field lookup by a given UDF number and value, with the same result rules as
   ''' OLD_GetFascnVelocityUserId. The loop runs only once, so the alias is always udf1 and there is
   ''' no AND. Example: field 12 gives LEFT JOIN ... udf1 ON (udf1.UserID=u.HostUserId AND
   ''' udf1.FieldNo=12) WHERE udf1.value= followed by the SqlForString form of the value.
   ''' </summary>
   Function GetHudIdVelocityUserId(lngHudIdUdf As Long, strHudIdValue As String,
                                   ByRef lngUserId As Long, ByRef strName As String,
                                   ByRef strDbError As String) As Boolean
      strDbError = ""
      lngUserId = -1
      strName = ""

      ' Bad input is rejected before any database work and, unlike a lookup miss, comes back with
      ' an error text.
      If lngHudIdUdf <= 0 Then
         strDbError = "Hud Id UDF is required"
         Return False
      End If

      If strHudIdValue = "" Then
         strDbError = "Hud Id value is required"
         Return False
      End If

      Dim objSb As New StringBuilder
      Dim objSb2 As New StringBuilder
      Dim lngUdfIndex As Long

      For lngUdfIndex = 0 To 0
         Dim lngUdfNo As Long = lngUdfIndex + 1
         Dim strTable As String = "udf" & lngUdfNo
         objSb.Append("LEFT JOIN " & m_strDbName & "..UserDefinedFields " & strTable & " ON " &
            "(" & strTable & ".UserID=u.HostUserId AND " &
            strTable & ".FieldNo=" & lngHudIdUdf & ")")
         If lngUdfIndex <> 0 Then objSb2.Append(" AND ")
         objSb2.Append(strTable & ".value=" & SqlForString(strHudIdValue, False))
      Next

      Dim strCmd As String = "SELECT u.HostUserId, u.FirstName, u.LastName " &
         "FROM " & m_strDbName & "..Users u " & objSb.ToString() & " WHERE " & objSb2.ToString()
      objSb = Nothing
      objSb2 = Nothing

      On Error Resume Next
      Dim objDs As DataSet = GetOleDbDataSet(strCmd, m_strConn, m_strAppRole, m_strAppRolePassword)
      If Err.Number <> 0 Then
         strDbError = "Error connecting to database; #" & Err.Number & ", " & Err.Description
         Return False
      End If
      On Error GoTo 0

      Dim objDr As DataRow = Nothing
      If GetFirstRow(objDs, objDr, 0) Then
         If GetLongDBValue(objDr, "HostUserId", lngUserId) Then
            strName = Trim(GetDBValue(objDr, "FirstName") & " " & GetDBValue(objDr, "LastName"))
            objDr = Nothing
            objDs = Nothing
            Return True
         End If
      End If

      objDr = Nothing
      objDs = Nothing
      Return False
   End Function

   ''' <summary>
   ''' Checks one known user against a set of UDF values using two queries. The first counts rows
   ''' where that user matches all values and sets fFascnMatches. The second reads the user's
   ''' current values for the same fields, without any value filter, and writes them into
   ''' arrFoundUdfs, a copy made from arrUdfs by CopyUdfs. Returns True once both queries run,
   ''' whatever they found.
   ''' </summary>
   Function CheckFascnForVelocityUserId(lngCurrentUserId As Long, arrUdfs() As CConfig.CFascnUDF,
                                        ByRef fCurrentUserUdfsFound As Boolean,
                                        ByRef arrFoundUdfs() As CConfig.CFascnUDF, ByRef fFascnMatches As Boolean,
                                        ByRef strDbError As String) As Boolean
      strDbError = ""
      fFascnMatches = False
      fCurrentUserUdfsFound = False
      arrFoundUdfs = Nothing
      If arrUdfs Is Nothing Then
         strDbError = "FASCN data is required"
         Return False
      End If

      arrFoundUdfs = CConfig.CFascnUDF.CopyUdfs(arrUdfs, False)
      ' Parallel 1-based Collections: position i holds the column "udfi.Value" and the field
      ' number behind it, so the second loop can map each result column back to its UDF.
      Dim colUdfs As New Collection
      Dim colUdfNos As New Collection

      Dim objSb As New StringBuilder
      Dim objSb2 As New StringBuilder
      Dim lngUdfIndex As Long
      For lngUdfIndex = 0 To UBound(arrUdfs)
         Dim objUdf As CConfig.CFascnUDF = arrUdfs(lngUdfIndex)

         Dim lngUdfNo As Long = lngUdfIndex + 1
         Dim strTable As String = "udf" & lngUdfNo
         objSb.Append("LEFT JOIN " & m_strDbName & "..UserDefinedFields " & strTable & " ON " &
            "(" & strTable & ".UserID=u.HostUserId AND " &
            strTable & ".FieldNo=" & objUdf.m_lngUdf & ")")
         If lngUdfIndex <> 0 Then objSb2.Append(" AND ")
         objSb2.Append(strTable & ".value=" & SqlForString(objUdf.m_strValue, False))

         colUdfs.Add(strTable & ".Value")
         colUdfNos.Add(objUdf.m_lngUdf)
      Next

      Dim objSbFields As New StringBuilder
      objSbFields.Append("SELECT ")
      For lngUdfIndex = 1 To colUdfs.Count
         If lngUdfIndex <> 1 Then objSbFields.Append(",")
         Dim strField As String = colUdfs(lngUdfIndex)
         ' Dropping the dot gives the column alias, for example "udf2.Value AS udf2Value". The
         ' second loop reads the result by that same name.
         Dim strFieldName As String = Replace(strField, ".", "")
         objSbFields.Append(strField & " AS " & strFieldName)
      Next

      ' strCmd1 filters on every value; strCmd2 keeps only the user filter, so it returns the
      ' user's row even when values differ, with NULL columns for fields the user lacks.
      Dim strCmd1 As String = "SELECT Count(*) FROM " & m_strDbName & "..Users u " + objSb.ToString() + " WHERE u.HostUserId=" &
                              lngCurrentUserId & " AND " & objSb2.ToString()
      Dim strCmd2 As String = objSbFields.ToString() + " FROM " & m_strDbName & "..Users u " + objSb.ToString() +
                              " WHERE u.HostUserId=" & lngCurrentUserId
      objSb = Nothing
      objSb2 = Nothing

      On Error Resume Next
      ' Both queries run before either result is looked at. A failure in either returns False with
      ' arrFoundUdfs already holding the unchanged copy.
      Dim objDs As DataSet = GetOleDbDataSet(strCmd1, m_strConn, m_strAppRole, m_strAppRolePassword)
      If Err.Number <> 0 Then
         strDbError = "Error getting count; #" & Err.Number & ", " & Err.Description
         Return False
      End If
      On Error GoTo 0

      On Error Resume Next
      Dim objDs2 As DataSet = GetOleDbDataSet(strCmd2, m_strConn, m_strAppRole, m_strAppRolePassword)
      If Err.Number <> 0 Then
         strDbError = "Error getting UDF values; #" & Err.Number & ", " & Err.Description
         Return False
      End If
      On Error GoTo 0

      Dim lngCount As Long
      If Not GetFirstValue(objDs, lngCount) Then
         strDbError = "Unexpected error; unable to get count value from query"
         objDs = Nothing
         objDs2 = Nothing
         Return False
      End If

      ' Any positive count counts as a match; zero leaves fFascnMatches False.
      If lngCount > 0 Then fFascnMatches = True
      objDs = Nothing

      Dim objDr2 As DataRow = Nothing
      If GetFirstRow(objDs2, objDr2, 0) Then
         ' Set when the user id exists in Users, even if none of the fields has a stored value.
         fCurrentUserUdfsFound = True
         For lngUdfIndex = 1 To colUdfs.Count
            Dim strField As String = colUdfs(lngUdfIndex)
            strField = Replace(strField, ".", "")
            Dim lngUdfNo As Long = colUdfNos(lngUdfIndex)

            Dim fError As Boolean = False
            Dim strValue As String
            ' A read error on one column is swallowed and only skips that field, which then keeps
            ' its copied value.
            On Error Resume Next
            strValue = GetDBValue(objDr2, strField)
            If Err.Number <> 0 Then fError = True
            On Error GoTo 0

            ' Empty values never overwrite the copy, so arrFoundUdfs holds database values where
            ' present and the caller's values elsewhere.
            If strValue <> "" And Not fError Then
               SetUdfValue(arrFoundUdfs, lngUdfNo, strValue)
            End If
         Next
      End If
      objDs2 = Nothing
      objDr2 = Nothing

      Return True
   End Function

   ''' <summary>
   ''' When personalIDOnly is True, only the person-id field is kept and m_ignore is not consulted;
   ''' otherwise m_ignore alone decides. Example: a person-id entry with m_ignore=True is used in
   ''' the first mode and skipped in the second.
   ''' </summary>
   Function DoWeIgnoreThisField(f As CConfig.CFascnUDF, personalIDOnly As Boolean) As Boolean
      If personalIDOnly Then
         '3.1.0 Personal ID only UDF values check
         If f.m_eField = CConfig.enFascnFields.ffPersonId Then
            Return False
         Else
            Return True
         End If
      Else
         Return f.m_ignore
      End If
   End Function

   ''' <summary>
   ''' Matches a user on the non-ignored UDF entries. Unlike the older lookups, it returns True
   ''' whenever the query runs and reports a hit through fFound, intPersonId and strName.
   ''' </summary>
   Function CheckUserWithUDFValues(arrUdfs() As CConfig.CFascnUDF,
                                   ByRef fFound As Boolean, ByRef intPersonId As Integer, ByRef strName As String,
                                   ByRef strDbError As String, personalIDOnly As Boolean) As Boolean
      strDbError = ""
      fFound = False
      intPersonId = -1
      strName = ""

      If arrUdfs Is Nothing Then
         strDbError = "FASCN data is required"
         Return False
      End If

      Dim objSb As New StringBuilder
      Dim objSb2 As New StringBuilder
      Dim lngUdfIndex As Long

      For lngUdfIndex = 0 To arrUdfs.Length - 1
         Dim objUdf As CConfig.CFascnUDF = arrUdfs(lngUdfIndex)
         If Not DoWeIgnoreThisField(objUdf, personalIDOnly) Then
            ' Aliases use the zero-based array index (udf0, udf2, ...), so skipped entries leave
            ' gaps but the aliases stay unique.
            Dim strTable As String = "udf" & lngUdfIndex
            objSb.Append("LEFT JOIN " & m_strDbName & "..UserDefinedFields " & strTable & " ON " &
               "(" & strTable & ".UserID=u.HostUserId AND " &
               strTable & ".FieldNo=" & objUdf.m_lngUdf & ")")
            ' AND is decided by builder length rather than index, because the first included entry
            ' need not be index 0.
            If objSb2.Length <> 0 Then objSb2.Append(" AND ")
            objSb2.Append(strTable & ".value=" & SqlForString(objUdf.m_strValue, False))
         End If
      Next

      Dim strCmd As String = " SELECT u.HostUserId, u.FirstName, u.LastName " &
         "FROM " & m_strDbName & "..Users u " & objSb.ToString() & " WHERE " & objSb2.ToString()
      objSb = Nothing
      objSb2 = Nothing

      On Error Resume Next
      Dim objDs As DataSet = GetOleDbDataSet(strCmd, m_strConn, m_strAppRole, m_strAppRolePassword)
      If Err.Number <> 0 Then
         strDbError = "Error connecting to database; #" & Err.Number & ", " & Err.Description
         Return False
      End If
      On Error GoTo 0

      Dim objDr As DataRow = Nothing
      If GetFirstRow(objDs, objDr, 0) Then
         ' The id is read as Integer here, where the older lookups read it as Long.
         If GetIntDBValue(objDr, "HostUserId", intPersonId) Then
            strName = Trim(GetDBValue(objDr, "FirstName") & " " & GetDBValue(objDr, "LastName"))
            fFound = True
         End If
      End If
      objDr = Nothing
      objDs = Nothing

      Return True
   End Function

   ''' <summary>
   ''' Single-field form for a UUID UDF, always aliased udf1, with the same output rules as
   ''' CheckUserWithUDFValues.
   ''' </summary>
   Function CheckUserWithUuidUDFValue(objUdf As CConfig.CUuidUDF, ByRef fFound As Boolean, ByRef intPersonId As Integer,
                                      ByRef strName As String, ByRef strDbError As String) As Boolean
      strDbError = ""
      fFound = False
      intPersonId = -1
      strName = ""

      If objUdf Is Nothing Then
         strDbError = "UUID data is required"
         Return False
      End If

      Dim objSb As New StringBuilder
      Dim objSb2 As New StringBuilder


      Dim strTable As String = "udf1"
      objSb.Append("LEFT JOIN " & m_strDbName & "..UserDefinedFields " & strTable & " ON " &
      "(" & strTable & ".UserID=u.HostUserId AND " &
      strTable & ".FieldNo=" & objUdf.m_lngUdf & ")")
      objSb2.Append(strTable & ".value=" & SqlForString(objUdf.m_strValue, False))

      Dim strCmd As String = " SELECT u.HostUserId, u.FirstName, u.LastName " &
   "FROM " & m_strDbName & "..Users u " & objSb.ToString() & " WHERE " & objSb2.ToString()
      objSb = Nothing
      objSb2 = Nothing

      On Error Resume Next
      Dim objDs As DataSet = GetOleDbDataSet(strCmd, m_strConn, m_strAppRole, m_strAppRolePassword)
      If Err.Number <> 0 Then
            strDbError = "Error connecting to database; #" & Err.Number & ", " & Err.Description
            Return False
      End If
      On Error GoTo 0

      Dim objDr As DataRow = Nothing
      If GetFirstRow(objDs, objDr, 0) Then
         If GetIntDBValue(objDr, "HostUserId", intPersonId) Then
            strName = Trim(GetDBValue(objDr, "FirstName") & " " & GetDBValue(objDr, "LastName"))
            fFound = True
         End If
      End If
      objDr = Nothing
      objDs = Nothing
      Return True
   End Function

   ''' <summary>
   ''' Sets the value on the first entry whose field number matches, changing that object inside the
   ''' caller's array. Returns False when there is no array or no matching entry.
   ''' </summary>
   Private Function SetUdfValue(arrUdfs() As CConfig.CFascnUDF, lngUdf As Long, strValue As String) As Boolean
      If arrUdfs IsNot Nothing Then
         Dim objUdf As CConfig.CFascnUDF
         For Each objUdf In arrUdfs
            If objUdf.m_lngUdf = lngUdf Then
               objUdf.m_strValue = strValue
               Return True
            End If
         Next
      End If
      Return False
   End Function

   ''' <summary>
   ''' update user photo with provided photo data. If user has pre-existing photoID the associated
   ''' record in UserImages is overwritten
   ''' </summary>
   ''' <param name="lngUserId">SQL Database user id to associate to photos</param>
   ''' <param name="bPhoto">photo to be stored in database</param>
   ''' <param name="fPrevPhotoOverwritten">true if a previous photo existed and was overwritten, false if no photo existed previously</param>
   ''' <param name="lngPrevPhotoId">photo id previously associated with user if it exists, if a previous photo didn't exist this wont be changed from -1</param>
   ''' <param name="strDbError">output parameter with string info described failure type</param>
   ''' <returns>true if successful, false if failed</returns>
   Function SavePrimaryPhoto(lngUserId As Long, bPhoto() As Byte, ByRef fPrevPhotoOverwritten As Boolean, ByRef lngPrevPhotoId As Long, ByRef strDbError As String) As Boolean
      Dim newPhotoAssociationRequired As Boolean = False
      Dim lngNewButtonId As Long

      strDbError = ""
      fPrevPhotoOverwritten = False
      lngPrevPhotoId = -1

      ' Built from m_strSqlServerName and m_strDbName rather than m_strConn, so both fields must
      ' be set, and the connect timeout is fixed at 15 seconds.
      Dim strConn As String = GetConnString()
      Dim conn As New SqlConnection(strConn)
      Dim strCmd As String

      Try
         conn.Open()

         ' The application role must be set on this connection before the SELECT, INSERT and
         ' UPDATEs below, because they all run on the same session.
         strCmd = "sp_setAppRole " & SqlForString(m_strAppRole, False) & "," & SqlForString(m_strAppRolePassword, False)
         Dim cmd As New SqlCommand(strCmd, conn)
         cmd.ExecuteNonQuery()

         'Get the user's Current PhotoID (null if they don't have one)
         strCmd = "SELECT PhotoID FROM " & m_strDbName & "..Users WHERE HostUserID=" & lngUserId
         Dim ds As DataSet = GetOleDbDataSet(strCmd, "", conn, False, True, "", "", False)

         Dim lngImageId As Long
         If Not GetFirstValue(ds, lngImageId) Then
            conn.Close()
            strDbError = "user with id: '" & lngUserId & "' was not found"
            Return False
         End If

         If ((lngImageId = 1) Or (lngImageId = 2)) Then 'image ids 1 or 2 are reserved for hardware return pics

            newPhotoAssociationRequired = True
            ' The INSERT and SELECT @@IDENTITY run as one batch, so the new image id comes back as
            ' a result set; @@IDENTITY gives the last identity value produced in this session.
            strCmd = "INSERT INTO " & m_strDbName & "..UserImages (Image) VALUES (@image) SELECT @@IDENTITY AS NewUserImageID"
            Dim cmdInsert As New SqlCommand(strCmd, conn)
            cmdInsert.Parameters.Add("@image", SqlDbType.VarBinary)
            cmdInsert.Parameters.Item("@image").Value = bPhoto
            cmdInsert.Parameters.Item("@image").Size = bPhoto.Length

            Dim da As New SqlDataAdapter(cmdInsert)
            ds = New DataSet
            ' Fill runs the batch on the connection that is already open, so it stays under the
            ' role set above.
            da.Fill(ds)

            ' The new id is required for the later Users.PhotoID update, so without it the method
            ' stops here.
            If Not GetFirstValue(ds, lngNewButtonId) Then
                strDbError = "unexpected error: unable to get id of newly saved image"
                ds = Nothing
                cmdInsert = Nothing
                Return False
            End If
            ds = Nothing
            cmdInsert = Nothing
            WriteToLog("UserImages, new button: " & lngNewButtonId, True)
         Else
            'else update the associated userImage.id (lngImageID)
            strCmd = "UPDATE " & m_strDbName & "..UserImages SET Image=@image WHERE UserImageId=" & lngImageId
            Dim cmdUpdate As New SqlCommand(strCmd, conn)
            fPrevPhotoOverwritten = True
            lngPrevPhotoId = lngImageId
            cmdUpdate.Parameters.Add("@image", SqlDbType.VarBinary)
            cmdUpdate.Parameters.Item("@image").Value = bPhoto
            cmdUpdate.Parameters.Item("@image").Size = bPhoto.Length()
            cmdUpdate.ExecuteNonQuery()
            WriteToLog("UserImages, existing button: " & lngImageId, True)
         End If
      Catch ex As Exception
         strDbError = "Error updating to UserImages: " & ex.Message
         conn = Nothing
         Return False

      End Try

      Dim cmd2 As SqlCommand = Nothing

      'If the user didn't have a photoId originally, we set that photoId to the 
      'new userImage.id (lngNewButtonID)
      If newPhotoAssociationRequired = True Then
         strCmd = "UPDATE " & m_strDbName & "..Users SET PhotoID=" & lngNewButtonId & " WHERE HostUserId=" &
                  lngUserId
         Try
            cmd2 = New SqlCommand(strCmd, conn)
            cmd2.ExecuteNonQuery()
         Catch ex As Exception
            strDbError = "Error updating user record's PhotoID: " & ex.Message
            conn.Close()
            cmd2 = Nothing
            Return False
         End Try
      End If

      conn.Close()
      cmd2 = Nothing
      Return True
   End Function

   ''' <summary>
   ''' Finds the stored certificate by user, certificate type and SHA-256 of the given bytes, then
   ''' writes both statuses and stamps LastCheckDate with server time. intUpdateCount takes the
   ''' affected-row count returned by ExecOleDbNonQuery. A count of 0 means no row held that hash,
   ''' yet the method still returns True.
   ''' </summary>
   Function UpdateUserAuthCert(fPivCert As Boolean, bAuthCert() As Byte, lngUserId As Long,
                               eCertStatus As CertCheck.enCertStatus, eCheckStatus As CertCheck.enLastCheckStatus,
                               ByRef intUpdateCount As Integer, ByRef strDbError As String) As Boolean
      strDbError = ""
      intUpdateCount = 0
      If bAuthCert Is Nothing Then
         strDbError = "cert data is NULL"
         Return False
      End If

      Dim strSha256Hash As String = ""
      If Not CertCheck.GetSha256Hash(bAuthCert, strSha256Hash, strDbError) Then
         strDbError = "GetSha256Hash failed: " & strDbError
         Return False
      End If

      ' These two type strings must match the ones SaveAuthCertToUserCertificates writes, or the
      ' WHERE finds nothing.
      Dim strCertType As String
      If fPivCert Then
         strCertType = "PIVAuthenticationCert"
      Else
         strCertType = "CardAuthenticationCert"
      End If

      Dim objCertStatus As Object = GetCertStatusDbValue(eCertStatus)
      Dim objCheckStatus As Object = GetLastCheckStatusDbValue(eCheckStatus)
      Dim strCmd As String = "UPDATE " & m_strDbName & "..UserCertificates " &
                             "SET CertStatus=" & SqlForString(objCertStatus, True) &
                             ", LastCheckDate=GetDate(), LastCheckStatus=" & SqlForString(objCheckStatus, True) &
                             " WHERE HostUserId=" & lngUserId &
                             " AND CertificateType=" & SqlForString(strCertType, False) &
                             " AND SHA256=" & SqlForString(strSha256Hash, False)

      Try
         intUpdateCount = ExecOleDbNonQuery(strCmd, m_strConn, Nothing, True, True, m_strAppRole, m_strAppRolePassword)
      Catch ex As Exception
         strDbError = "Exception: " & ex.Message
         Return False
      End Try

      Return True
   End Function

   ''' <summary>
   ''' Counts rows for the user, type and SHA-256 of the given bytes. Returns True whenever the
   ''' query runs; fFound and strCertHash are set only on a positive count.
   ''' </summary>
   Function CheckForUserAuthCert(fPivCert As Boolean, bAuthCert() As Byte, lngUserId As Long,
                                 ByRef fFound As Boolean, ByRef strCertHash As String, ByRef strDbError As String) _
      As Boolean
      strDbError = ""
      fFound = False
      strCertHash = ""
      If bAuthCert Is Nothing Then
         strDbError = "cert data is NULL"
         Return False
      End If

      Dim strSha256Hash As String = ""
      If Not GetSha256Hash(bAuthCert, strSha256Hash, strDbError) Then
         strDbError = "GetSha256Hash failed: " & strDbError
         Return False
      End If

      Dim strCertType As String
      If fPivCert Then
         strCertType = "PIVAuthenticationCert"
      Else
         strCertType = "CardAuthenticationCert"
      End If

      Dim strCmd As String = "SELECT Count(*) FROM " & m_strDbName & "..UserCertificates " &
                             "WHERE HostUserId=" & lngUserId &
                             " AND CertificateType=" & SqlForString(strCertType, False) &
                             " AND SHA256=" & SqlForString(strSha256Hash, False)

      Dim objDs As DataSet = Nothing
      Try
         objDs = GetOleDbDataSet(strCmd, m_strConn, m_strAppRole, m_strAppRolePassword)
      Catch ex As Exception

         strDbError = "Error selecting count: " & ex.Message
         Return False
      End Try

      Dim lngCount As Long
      ' A failed read of the count is treated the same as zero: True with fFound left False.
      If GetFirstValue(objDs, lngCount) AndAlso lngCount > 0 Then
         objDs = Nothing
         fFound = True
         strCertHash = strSha256Hash
         Return True
      End If
      objDs = Nothing

      Return True
   End Function

   ''' <summary>
   ''' save/update user's auth cert
   ''' </summary>
   ''' <param name="fPivCert">true to copy PIV auth cert, false to copy CHUID cert</param>
   ''' <param name="bAuthCert">public portion of auth cert to save to UserCertificates</param>
   ''' <param name="lngUserId">SQL Server user id to associate with auth cert</param>
   ''' <param name="strDbError">output string w/ additional error info</param>
   Function SaveAuthCertToUserCertificates(fPivCert As Boolean, bAuthCert() As Byte, lngUserId As Long,
                                           ByRef strDbError As String, Optional fCertValidated As Boolean = False,
                                           Optional eCertStatus As CertCheck.enCertStatus = 0,
                                           Optional eCheckStatus As CertCheck.enLastCheckStatus = 0) As Boolean
      strDbError = ""

      Dim strCertType As String
      If fPivCert Then
         strCertType = "PIVAuthenticationCert"
      Else
         strCertType = "CardAuthenticationCert"
      End If

      ' Insert versus update depends only on whether the user already has any row of this type,
      ' whatever its hash, so this method keeps at most one new row per user and type.
      Dim fInsert As Boolean = True
      Dim strCmd As String = "SELECT Count(*) FROM " & m_strDbName & "..UserCertificates " &
                             "WHERE HostUserId=" & lngUserId &
                             " AND CertificateType=" & SqlForString(strCertType, False)

      Dim objDs As DataSet = Nothing
      Try
         objDs = GetOleDbDataSet(strCmd, m_strConn, m_strAppRole, m_strAppRolePassword)
      Catch ex As Exception
         strDbError = "Error selecting count: " & ex.Message
         Return False
      End Try

      Dim lngCount As Long
      ' Any positive count switches to UPDATE, which rewrites every row for that user and type.
      If GetFirstValue(objDs, lngCount) AndAlso lngCount > 0 Then
         fInsert = False
      End If
      objDs = Nothing

      ' The cert is checked for Nothing only after the count query, so that query runs even for
      ' missing data.
      If bAuthCert Is Nothing Then
         strDbError = "cert data is NULL"
         Return False
      End If

      Dim strSha256Hash As String = ""
      If Not GetSha256Hash(bAuthCert, strSha256Hash, strDbError) Then
         strDbError = "GetSha256Hash failed: " & strDbError
         Return False
      End If

      ' Without validation, status columns are written as NULL on update, so check results from an
      ' earlier certificate are not carried over. With validation, the given statuses are written
      ' and LastCheckDate is set to server time.
      If Not fCertValidated Then
         If fInsert Then
            strCmd = "INSERT INTO " & m_strDbName & "..UserCertificates " &
                     "(HostUserId,CertificateType,Certificate,SHA256) " &
                     "VALUES (" & lngUserId & "," & SqlForString(strCertType, False) & ",@Certificate," &
                     SqlForString(strSha256Hash, False) & ")"
         Else
                strCmd = "UPDATE " & m_strDbName & "..UserCertificates " &
                         "SET Certificate=@Certificate, SHA256=" & SqlForString(strSha256Hash, False) & ", " &
                         "CertStatus=NULL, LastCheckDate=NULL, " &
                         "LastCheckStatus=NULL WHERE " &
                         "HostUserId=" & lngUserId &
                         " AND CertificateType=" & SqlForString(strCertType, False)
        End If
      Else
         Dim objCertStatus As Object = GetCertStatusDbValue(eCertStatus)
         Dim objCheckStatus As Object = GetLastCheckStatusDbValue(eCheckStatus)
         If fInsert Then
               strCmd = "INSERT INTO " & m_strDbName & "..UserCertificates " &
                        "(HostUserId,CertificateType,Certificate,SHA256,CertStatus,LastCheckDate,LastCheckStatus) VALUES (" &
                        lngUserId & "," & SqlForString(strCertType, False) & ",@Certificate," & SqlForString(strSha256Hash, False) &
                        "," & SqlForString(objCertStatus, True) & ",GetDate()," & SqlForString(objCheckStatus, True) & ")"
         Else
               strCmd = "UPDATE " & m_strDbName & "..UserCertificates " &
                        "SET Certificate=@Certificate, SHA256=" & SqlForString(strSha256Hash, False) &
                        ", CertStatus=" & SqlForString(objCertStatus, True) & ", " &
                        "LastCheckDate=GetDate(), LastCheckStatus=" & SqlForString(objCheckStatus, True) &
                        " WHERE HostUserId=" & lngUserId &
                        " AND CertificateType=" & SqlForString(strCertType, False)
         End If
      End If

      Try
         ' A plain SqlConnection on m_strConn; no sp_setAppRole is run on it, unlike in
         ' SavePrimaryPhoto.
         Dim conn As New SqlConnection(m_strConn)
         conn.Open()

         ' Each of the four statements has exactly one @Certificate, and this parameter fills it.
         Dim cmdUpdate As New SqlCommand(strCmd, conn)
         cmdUpdate.Parameters.Add("@Certificate", SqlDbType.VarBinary)
         cmdUpdate.Parameters.Item("@Certificate").Value = bAuthCert
         cmdUpdate.Parameters.Item("@Certificate").Size = bAuthCert.Length
         cmdUpdate.ExecuteNonQuery()

         conn.Close()
         conn = Nothing

      Catch ex As Exception
         strDbError = "Error saving data: " & ex.Message
         Return False
      End Try

      Return True
   End Function

   ''' <summary>
   ''' Builds one CCredential per row whose CredentialId reads as Long and skips the others. Returns
   ''' True whenever the query runs; with no usable rows, arrCredentials stays Nothing rather than
   ''' an empty array.
   ''' </summary>
   Function GetUserCredentials(lngUserId As Long, ByRef arrCredentials() As CCredential, ByRef strError As String) _
      As Boolean
      strError = ""
      arrCredentials = Nothing

      Dim strCmd As String = "SELECT CredentialId,HostIsActivated,fDeactivated FROM " & m_strDbName &
                             "..UserCredentials WHERE " & "HostUserId=" & lngUserId

      Dim objDs As DataSet
      Try
         objDs = GetOleDbDataSet(strCmd, m_strConn, m_strAppRole, m_strAppRolePassword)
      Catch ex As Exception
         strError = "Exception: " & ex.Message
         Return False
      End Try

      Dim objColl As New Collection
      Dim objRows As DataRowCollection = Nothing
      If GetRows(objDs, objRows) Then
         For Each objRow As DataRow In objRows
            Dim lngCredentialId As Long
            If GetLongDBValue(objRow, "CredentialId", lngCredentialId) Then
               Dim fHostIsActivated As Boolean = GetBoolDBValue(objRow, "HostIsActivated")
               Dim fDeactivated As Boolean = GetBoolDBValue(objRow, "fDeactivated")
               objColl.Add(New CCredential(lngUserId, lngCredentialId, fHostIsActivated, fDeactivated))
            End If
         Next
      End If
      objRows = Nothing
      objDs = Nothing

      If objColl.Count > 0 Then
         ' The Collection is 1-based and the array 0-based, so item i goes to index i-1.
         ReDim arrCredentials(objColl.Count - 1)
         Dim lngIndex As Long
         For lngIndex = 1 To objColl.Count
            arrCredentials(lngIndex - 1) = objColl.Item(lngIndex)
         Next
      End If
      objColl = Nothing

      Return True
   End Function

   ''' <summary>
   ''' Looks up a group id by exact name. Returns True only when an id is read. An empty name or an
   ''' unknown group returns False with strDbError empty, so only a non-empty strDbError signals a
   ''' database error.
   ''' </summary>
   Function GetPersonGroupId(strName As String, ByRef intId As Integer, ByRef strDbError As String) As Boolean
      intId = -1
      strDbError = ""

      If strName = "" Then Return False

      Dim strCmd As String = "SELECT PersonGroupID FROM " & m_strDbName & "..PersonGroups WHERE GroupName=" &
                             SqlForString(strName, False)
      Dim objDs As DataSet
      Try
         objDs = GetOleDbDataSet(strCmd, m_strConn, m_strAppRole, m_strAppRolePassword)
      Catch ex As Exception
         strDbError = "Exception: " & ex.Message
         Return False
      End Try

      Dim objDr As DataRow = Nothing
      If GetFirstRow(objDs, objDr, 0) Then
         If GetIntDBValue(objDr, "PersonGroupID", intId) Then
            objDr = Nothing
            objDs = Nothing
            Return True
         End If
      End If

      objDr = Nothing
      objDs = Nothing

      Return False
   End Function

   ''' <summary>
   ''' Collects the door groups (joined through HostZone) and the master door groups (joined through
   ''' MasterDoorGroupId) assigned to one credential. Each id array grows by one per row together
   ''' with its name array, so index i in both refers to the same group. An array with no rows stays
   ''' Nothing. Example: rows (4,"Lobby") and (9,"Lab") give ids {4,9} and names {"Lobby","Lab"}.
   ''' </summary>
   Function GetDoorGroupsForCredential(lngCredentialId As Long,
                                       ByRef arrDoorGroupIds() As Long, ByRef arrMasterDoorGroupIds() As Long,
                                       ByRef strDbError As String, Optional ByRef arrDoorGroupNames() As String = Nothing,
                                       Optional ByRef arrMasterDoorGroupNames() As String = Nothing) As Boolean
      strDbError = ""
      arrDoorGroupIds = Nothing
      arrMasterDoorGroupIds = Nothing
      arrDoorGroupNames = Nothing
      arrMasterDoorGroupNames = Nothing

      Dim strCmd As String = "SELECT c.DoorGroupId, c.DoorGroupName " &
                             "FROM " & m_strDbName & "..UserCredentials a, " & m_strDbName &
                             "..UserCredentialFunctions b, " & m_strDbName & "..DoorGroups c " &
                             "WHERE a.CredentialId = b.CredentialId AND b.HostZone = c.DoorGroupId AND " &
                             "a.CredentialId = " & lngCredentialId
      Dim objDs As DataSet = Nothing
      Dim objDr As DataRow
      Dim objRows As DataRowCollection

      Try
         objDs = GetOleDbDataSet(strCmd, m_strConn, m_strAppRole, m_strAppRolePassword)
      Catch ex As Exception
         strDbError = ex.Message
         Return False
      End Try

      objRows = Nothing
      If GetRows(objDs, objRows) Then
         For Each objDr In objRows
            Dim lngDoorGroupId As Long

            If GetLongDBValue(objDr, "DoorGroupId", lngDoorGroupId) Then
               ' The name arrays are resized alongside the id arrays, so the two pairs always keep
               ' the same length.
               If arrDoorGroupIds Is Nothing Then
                  ReDim arrDoorGroupIds(0)
                  ReDim arrDoorGroupNames(0)
               Else
                  ReDim Preserve arrDoorGroupIds(UBound(arrDoorGroupIds) + 1)
                  ReDim Preserve arrDoorGroupNames(UBound(arrDoorGroupNames) + 1)
               End If

               arrDoorGroupIds(UBound(arrDoorGroupIds)) = lngDoorGroupId
               arrDoorGroupNames(UBound(arrDoorGroupNames)) = GetDBValue(objDr, "DoorGroupName")
            End If
         Next
      End If
      objDs = Nothing
      objRows = Nothing

      strCmd = "SELECT c.MasterDoorGroupId, c.MasterDoorGroupName " &
               "FROM " & m_strDbName & "..UserCredentials a, " & m_strDbName &
               "..UserCredentialFunctions b, " & m_strDbName & "..MasterDoorGroups c " &
               "WHERE a.CredentialId = b.CredentialId AND b.MasterDoorGroupId = c.MasterDoorGroupId AND " &
               "a.CredentialId = " & lngCredentialId

      ' If this second query fails, the method returns False even though the door-group arrays are
      ' already filled.
      Try
         objDs = GetOleDbDataSet(strCmd, m_strConn, m_strAppRole, m_strAppRolePassword)
      Catch ex As Exception
         strDbError = ex.Message
         Return False
      End Try

      objRows = Nothing
      If GetRows(objDs, objRows) Then
         For Each objDr In objRows
            Dim lngMasterDoorGroupId As Long

            If GetLongDBValue(objDr, "MasterDoorGroupId", lngMasterDoorGroupId) Then

               If arrMasterDoorGroupIds Is Nothing Then
                  ReDim arrMasterDoorGroupIds(0)
                  ReDim arrMasterDoorGroupNames(0)
               Else
                  ReDim Preserve arrMasterDoorGroupIds(UBound(arrMasterDoorGroupIds) + 1)
                  ReDim Preserve arrMasterDoorGroupNames(UBound(arrMasterDoorGroupNames) + 1)
               End If

               arrMasterDoorGroupIds(UBound(arrMasterDoorGroupIds)) = lngMasterDoorGroupId
               arrMasterDoorGroupNames(UBound(arrMasterDoorGroupNames)) = GetDBValue(objDr, "MasterDoorGroupName")
            End If
         Next
      End If

      objDs = Nothing
      objRows = Nothing

      Return True
   End Function

   ''' <summary>
   ''' Reads the server, database, connect timeout and role password from the registry, trying the
   ''' native key first and then the Wow6432Node view. The role password is the exception and checks
   ''' the Wow6432Node view first. A missing value comes back as Nothing, which VB compares equal to
   ''' "", so it falls through to the next source. The string uses the values just read, not the
   ''' member fields. On an exception it returns whatever was built so far, possibly "".
   ''' </summary>
   Private Function GetConnectionString() As String
      Dim strSqlServer As String = ""
      Dim strDbName As String = ""
      Dim strStartTimout As String = ""
      Dim strConn As String = ""
      Dim strDecryptError As String = ""

      Try
         strSqlServer = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database", "ServerName", "")
         If strSqlServer = "" Then
            strSqlServer =
               Registry.GetValue(
                  "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database", "ServerName", "")
         End If

         ' Member values that are already set take precedence; the registry only fills empty ones.
         If m_strSqlServerName = "" Then
            m_strSqlServerName = strSqlServer
         End If

         strDbName = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database", "Database", "")
         If strDbName = "" Then
            strDbName =
               Registry.GetValue(
                  "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database", "Database", "")
         End If

         If m_strDbName = "" Then
            m_strDbName = strDbName
         End If

         If m_strAppRolePassword = "" Then
            m_strAppRolePassword =
               Registry.GetValue(
                  "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Client", "ApplicationRole", "")
         End If

         If m_strAppRolePassword = "" Then
            m_strAppRolePassword =
               Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Client", "ApplicationRole", "")
         End If

         If m_strAppRolePassword <> "" Then
            m_strAppRolePassword = CConfig.EncryptString(m_strAppRolePassword, strDecryptError, True)
         End If

         If m_strAppRole = "" Then
            m_strAppRole = "Velocity Users"
         End If

         ' The default "15" applies only when the value is missing; the Wow6432Node read runs only
         ' if the first read returns an empty string.
         strStartTimout = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database",
                                   "SQLServerStartTimout", "15")
         If strStartTimout = "" Then
            strStartTimout =
               Registry.GetValue(
                  "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database", "SQLServerStartTimout",
                  "")
         End If

         strConn = "Server=" & strSqlServer & ";Database=" & strDbName & ";Trusted_Connection=yes"
         strConn = strConn & ";Connect Timeout=" & strStartTimout & ";Pooling=False"
      Catch ex As Exception
         WriteToLog("Exception in GetConnString: " & ex.Message, True)
      End Try

      WriteToLog("Connection String: " & strConn, True)

      Return strConn
   End Function

   ''' <summary>
   ''' Counts rows in VelocityServices for the named service with Installed=1; Convert.ToBoolean
   ''' turns 0 into False and any other count into True. Errors are logged and give False.
   ''' </summary>
   Function GetVelocityDBMode() As Boolean
      Dim bReturn As Boolean = False

      Using conn = New SqlConnection(m_strConn)
         Dim selectCmd As New SqlCommand(
               "SELECT Count(*) FROM [VelocityServices] Where [ServiceName] = 'Velocity Cert Check Service' and [Installed] = 1",
               conn)
         Try
            conn.Open()

            bReturn = Convert.ToBoolean(selectCmd.ExecuteScalar())
            conn.Close()
         Catch ex As Exception
            WriteToLog("Exception in GetVelocityDBMode: " & ex.Message, True)
         End Try
      End Using

      Return bReturn
   End Function

   ''' <summary>
   ''' Same count-to-Boolean pattern against MiscProperties for the FICAMEnabled entry; errors are
   ''' logged and give False.
   ''' </summary>
   Function GetFICAMMode() As Boolean
      Dim bReturn As Boolean = False

      Using conn = New SqlConnection(m_strConn)
         Dim selectCmd As New SqlCommand("SELECT Count(*) FROM [MiscProperties] Where [Name] = 'FICAMEnabled' and [Value] = 1", conn)
         Try
            conn.Open()

            bReturn = Convert.ToBoolean(selectCmd.ExecuteScalar())
            conn.Close()
         Catch ex As Exception
            WriteToLog("Exception in GetFICAMMode: " & ex.Message, True)
         End Try
      End Using

      Return bReturn
   End Function

   ''' <summary>
   ''' Insert-or-update keyed by Application and Property. A stored empty Value looks the same as no
   ''' row to GetPIVCertCheckSetting, which then leads to the INSERT branch. Nothing arguments are
   ''' stored as "". Exceptions are not caught here and reach the caller.
   ''' </summary>
   Sub SetPIVCertCheckSetting(sApplication As String, sProperty As String, sValue As String)
      Using conn = New SqlConnection(m_strConn)
         conn.Open()

         If GetPIVCertCheckSetting(sApplication, sProperty) = "" Then
            Dim sbInsert As New Text.StringBuilder

            sbInsert.Append("INSERT INTO [PIVCertCheckingServiceConfig] " & vbCrLf)
            sbInsert.Append("           ([Application] " & vbCrLf)
            sbInsert.Append("           ,[Property] " & vbCrLf)
            sbInsert.Append("           ,[Value]) " & vbCrLf)
            sbInsert.Append("     VALUES " & vbCrLf)
            sbInsert.Append("           (@Application" & vbCrLf)
            sbInsert.Append("           ,@Property" & vbCrLf)
            sbInsert.Append("           ,@Value)")


            Dim insertCmd As New SqlCommand(sbInsert.ToString, conn)
            insertCmd.Parameters.AddWithValue("@Application", If(sApplication, ""))
            insertCmd.Parameters.AddWithValue("@Property", If(sProperty, ""))
            insertCmd.Parameters.AddWithValue("@Value", If(sValue, ""))

            insertCmd.ExecuteNonQuery()
         Else
            ' Application is set to the same value used in the WHERE, so only Value actually
            ' changes.
            Dim updateCMD As New SqlCommand("UPDATE [PIVCertCheckingServiceConfig] SET " &
                                            "Application=@Application" &
                                            ",Value=@Value" &
                                            " WHERE " & "[Application] = @Application AND " & "[Property] = @Property",
                                            conn)
            updateCMD.Parameters.AddWithValue("@Application", If(sApplication, ""))
            updateCMD.Parameters.AddWithValue("@Property", If(sProperty, ""))
            updateCMD.Parameters.AddWithValue("@Value", If(sValue, ""))

            updateCMD.ExecuteNonQuery()

         End If

         conn.Close()
      End Using
   End Sub

   ''' <summary>
   ''' Returns the stored Value for Application and Property. ExecuteScalar gives Nothing when no
   ''' row matches, and that case is logged. A database NULL becomes "" through ToString. An
   ''' exception is logged and also yields "".
   ''' </summary>
   Function GetPIVCertCheckSetting(sApplication As String, sProperty As String) As String
      Dim sReturn As String = ""

      Using conn = New SqlConnection(m_strConn)
         Dim selectCmd As New SqlCommand("SELECT [Value] FROM [PIVCertCheckingServiceConfig] WHERE " &
                                         "[Application] = @Application AND [Property] = @Property",
                                         conn)
         selectCmd.Parameters.AddWithValue("@Application", If(sApplication, ""))
         selectCmd.Parameters.AddWithValue("@Property", If(sProperty, ""))
         Try
            conn.Open()

            Dim vCount As Object = selectCmd.ExecuteScalar

            If vCount Is Nothing Then
               sReturn = ""
               WriteToLog("Couldn't retrieve property : " & sApplication & ":" & sProperty, True)
               WriteToLog("Using CMD: " & selectCmd.CommandText, True)
            Else
               sReturn = vCount.ToString
            End If

            conn.Close()
         Catch ex As Exception
            WriteToLog("Exception in GetPIVCertCheckSetting: " & ex.Message, True)
         End Try
      End Using

      Return sReturn
   End Function

   ''' <summary>
   ''' Flags of one user credential as read by GetUserCredentials.
   ''' </summary>
   Public Class CCredential
      Public m_lngHostUserId As Long
      Public m_lngCredentialId As Long
      Public m_fHostIsActivated As Boolean
      Public m_fDeactivated As Boolean

      Public Enum enCredentialStatus As Integer
         stUNDEFINED = 0
         stDisabled = 1
         stInactive = 2
         stActive = 3
      End Enum

      Sub New(lngUserId As Long, lngCredentialId As Long, fHostIsActivated As Boolean, fDeactivated As Boolean)
         m_lngHostUserId = lngUserId
         m_lngCredentialId = lngCredentialId
         m_fHostIsActivated = fHostIsActivated
         m_fDeactivated = fDeactivated
      End Sub

      ''' <summary>
      ''' Inactive wins over disabled: HostIsActivated=False gives stInactive even when fDeactivated
      ''' is True. Only a credential that is activated and not deactivated is stActive, and
      ''' stUNDEFINED is never returned here. strLogInfo records the flags that decided the status.
      ''' </summary>
      Function CredentialStatus(Optional ByRef strLogInfo As String = "") As enCredentialStatus
         strLogInfo = ""
         Dim eStatus As enCredentialStatus = enCredentialStatus.stUNDEFINED
         If Not m_fHostIsActivated Then
            eStatus = enCredentialStatus.stInactive
            strLogInfo = "HostIsActivated=False"
         ElseIf m_fDeactivated Then
            eStatus = enCredentialStatus.stDisabled
            strLogInfo = "HostIsActivated=True,fDeactivated=True"
         Else
            eStatus = enCredentialStatus.stActive
            strLogInfo = "HostIsActivated=True,fDeactivated=False"
         End If
         Return eStatus
      End Function
   End Class

End Class
