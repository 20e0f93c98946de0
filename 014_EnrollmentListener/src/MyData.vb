' MyData is a set of shared helpers for SQL Server through SqlClient. It builds quoted SQL
' literals, reads typed values from DataRows with DBNull mapped to a default, and runs queries,
' non-queries, transactions and stored procedures. Most query methods take a connection string
' either from the config connectionStrings section by key or directly. They open a SqlConnection
' unless the caller passes one ByRef, may switch to an application role with sp_setAppRole, run
' the SQL, and close the connection only when asked. Keeping fCloseConnection False and passing
' the same ByRef variable lets several calls share one open connection. GetFirstRow, GetFirstValue
' and GetRows read the DataSets these methods return.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Threading

Class MyData

    ''' <summary>
    ''' Builds a "name=value" fragment with the value quoted by SqlForString. An empty value with
    ''' fNoBlankValue True returns "", so that column is left out. For example, AddParam("Name",
    ''' "O'Neil") gives ",Name='O''Neil'".
    ''' </summary>
    Private Shared Function AddParam(ByVal strName As String, ByVal strValue As String, Optional ByVal fNoBlankValue As Boolean = True, Optional ByVal fPreceedWithComma As Boolean = True) As String
        If strValue = "" And fNoBlankValue Then
            Return ""
        End If
        If fPreceedWithComma Then
            Return "," & strName & "=" & MyData.SqlForString(strValue)
        Else
            Return strName & "=" & MyData.SqlForString(strValue)
        End If
    End Function
    ''' <summary>
    ''' The integer is appended unquoted, so AddParam("Id", 5) gives ",Id=5" and AddParam("Id", 5,
    ''' False) gives "Id=5".
    ''' </summary>
    Private Shared Function AddParam(ByVal strName As String, ByVal lngValue As Integer, Optional ByVal fPreceedWithComma As Boolean = True) As String
        If fPreceedWithComma Then
            Return "," & strName & "=" & lngValue
        Else
            Return strName & "=" & lngValue
        End If
    End Function
    ''' <summary>
    ''' Embedded single quotes are doubled and the result is wrapped in quotes, so "it's" becomes
    ''' "'it''s'". Only a blank string with fNullForBlankString True yields the unquoted keyword
    ''' NULL; otherwise "" becomes "''". Both parameters are Object, so the comparison and the And
    ''' are evaluated late-bound, and both sides are always evaluated.
    ''' </summary>
    Public Shared Function SqlForString(ByVal str As Object, Optional ByVal fNullForBlankString As Object = False) As Object
        If (str = "") And fNullForBlankString Then
            Return "NULL"
        Else
            Return "'" & Replace(str, "'", "''") & "'"
        End If
    End Function
    ''' <summary>
    ''' Delegates to the Object overload, so a DBNull field comes back as "" and any other value
    ''' goes through CStr.
    ''' </summary>
    Public Shared Function GetDBValue(ByRef rw As DataRow, ByVal strField As String) As String
        Return MyData.GetDBValue(rw(strField))
    End Function
    ''' <summary>
    ''' DBNull reads as False. Any other value goes through CBool, so a bit column maps directly and
    ''' a nonzero number gives True.
    ''' </summary>
    Public Shared Function GetBoolDBValue(ByRef rw As DataRow, ByVal strField As String) As Boolean
        If IsDBNull(rw(strField)) Then
            Return False
        Else
            Return CBool(rw(strField))
        End If
    End Function
    ''' <summary>
    ''' Returns Nothing for DBNull. CType throws if the field holds anything other than a byte
    ''' array.
    ''' </summary>
    Public Shared Function GetBinaryDBValue(ByRef rw As DataRow, ByVal strField As String) As Byte()
        If IsDBNull(rw(strField)) Then
            Return Nothing
        Else
            Return CType(rw(strField), Byte())
        End If
    End Function
    ''' <summary>
    ''' On DBNull it returns False and leaves lngValue at whatever the caller set. A value that CLng
    ''' cannot convert raises the conversion exception to the caller.
    ''' </summary>
    Public Shared Function GetLongDBValue(ByRef rw As DataRow, ByVal strField As String, ByRef lngValue As Long) As Boolean
        'return true if value was not null and no exception found
        If IsDBNull(rw(strField)) Then
            Return False
        Else
            lngValue = CLng(rw(strField))
            Return True
        End If
    End Function
    ''' <summary>
    ''' DBNull is reported through MyFunctions.RaiseError before conversion. CLng rounds to even, so
    ''' 12.5 gives 12 and 13.5 gives 14.
    ''' </summary>
    Public Shared Function GetLongDBValue(ByRef rw As DataRow, ByVal strField As String) As Long
        If IsDBNull(rw(strField)) Then
            MyFunctions.RaiseError("MyData", "GetLongDBValue", "NULL value found")
        End If
        Return CLng(rw(strField))
    End Function
    ''' <summary>
    ''' Same contract as the Long out-parameter version, but converts with CInt and takes the row
    ''' ByVal.
    ''' </summary>
    Public Shared Function GetIntDBValue(ByVal rw As DataRow, ByVal strField As String, ByRef intValue As Integer) As Boolean
        'return true if value was not null and no exception found
        If IsDBNull(rw(strField)) Then
            Return False
        Else
            intValue = CInt(rw(strField))
            Return True
        End If
    End Function
    Public Shared Function GetDBValue(ByRef rw As DataRow, ByVal intIndex As Integer) As String
        Return MyData.GetDBValue(rw(intIndex))
    End Function
    ''' <summary>
    ''' Every string reader funnels through here. DBNull gives "", and anything else goes through
    ''' CStr, so the integer 42 gives "42".
    ''' </summary>
    Public Shared Function GetDBValue(ByRef value As Object) As String
        If IsDBNull(value) Then
            Return ""
        Else
            Return CStr(value)
        End If
    End Function
    ''' <summary>
    ''' The ordinal is resolved once by name and reused for both reads. GetOrdinal throws if the
    ''' column name is not in the result.
    ''' </summary>
    Private Shared Function GetDBValue(ByRef rdr As SqlDataReader, ByVal strField As String) As String
        Dim intIndex As Integer = rdr.GetOrdinal(strField)
        If IsDBNull(rdr.GetValue(intIndex)) Then
            Return ""
        Else
            Return CStr(rdr.GetValue(intIndex))
        End If
    End Function
    ''' <summary>
    ''' rw is reset first, so a False result never leaves a stale row in the caller's variable. Any
    ''' out-of-range index returns False instead of throwing: with two tables, index 2 or -1 fails
    ''' the checks.
    ''' </summary>
    Public Shared Function GetFirstRow(ByVal ds As DataSet, ByRef rw As DataRow, Optional ByVal intTableIndex As Integer = 0) As Boolean
        'pass back reference to the first row of the requested table of the dataset
        Dim dt As DataTable

        rw = Nothing
        If ds.Tables.Count > 0 And intTableIndex >= 0 Then
            If ds.Tables.Count > intTableIndex Then
                dt = ds.Tables(intTableIndex)
                If dt.Rows.Count > 0 Then
                    rw = dt.Rows(0)
                    Return True
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Looks only at table 0 and returns Nothing when there is no table or no row. ds itself must
    ''' not be Nothing, since Tables is read without a check.
    ''' </summary>
    Public Shared Function GetFirstRow(ByVal ds As DataSet) As DataRow
        If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            Return ds.Tables(0).Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns True whenever a first row exists, even if column 0 is DBNull; in that case strValue
    ''' becomes "".
    ''' </summary>
    Public Shared Function GetFirstValue(ByVal ds As DataSet, ByRef strValue As String) As Boolean
        Dim rw As DataRow = MyData.GetFirstRow(ds)
        If rw IsNot Nothing Then
            strValue = MyData.GetDBValue(rw, 0)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Column 0 is read as a string (DBNull gives "") and parsed by MyFunctions.GetLong. The result
    ''' is True only when both the row exists and GetLong reports success.
    ''' </summary>
    Public Shared Function GetFirstValue(ByVal ds As DataSet, ByRef lngValue As Long) As Boolean
        Dim rw As DataRow = MyData.GetFirstRow(ds)
        If rw IsNot Nothing Then
            If MyFunctions.GetLong(MyData.GetDBValue(rw, 0), lngValue) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' An empty result returns Nothing rather than an empty collection, so callers must check
    ''' before a For Each.
    ''' </summary>
    Public Shared Function GetRows(ByVal ds As DataSet) As DataRowCollection
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            Return ds.Tables(0).Rows
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' rwCol is cleared first and is set only when table 0 has at least one row. Only in that case
    ''' does the method return True.
    ''' </summary>
    Public Shared Function GetRows(ByVal ds As DataSet, ByRef rwCol As DataRowCollection) As Boolean
        rwCol = Nothing
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            rwCol = ds.Tables(0).Rows
            If rwCol.Count > 0 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' A conn passed in is used as is and the key is only used to read the string. When conn is
    ''' Nothing, the new connection is assigned back through ByRef so a later call can reuse it.
    ''' </summary>
    Public Shared Function ExecOleDbNonQuery(ByVal strSql As String, ByVal strConnKey As String,
    Optional ByRef conn As SqlConnection = Nothing, Optional ByVal fCloseConnection As Boolean = True,
    Optional ByVal fConnKeyIsConnectionString As Boolean = False, Optional ByVal strAppRole As String = "", Optional ByVal strAppRolePassword As String = "") As Integer
        Dim intRows As Integer
        Dim cmd As SqlCommand
        Dim strConn As String = ""
        Dim da As SqlDataAdapter
        Dim ds As DataSet
        Dim strCurAppRole As String = ""
        Dim strSql2 As String

        ' ConnectionStrings returns Nothing for an unknown key, so ToString then throws a
        ' NullReferenceException.
        If fConnKeyIsConnectionString = False Then
            strConn = System.Configuration.ConfigurationManager.ConnectionStrings(strConnKey).ToString()
        Else
            strConn = strConnKey
        End If

        'open the connection to the 1 DB
        If (conn Is Nothing) Then
            conn = New SqlConnection(strConn)
            Try
                conn.Open()
            Catch ex As Exception
                ' On a failed open, the connection is closed and the caller's variable cleared
                ' before the original exception is rethrown.
                conn.Close()
                conn = Nothing
                Throw
            End Try
        End If


        ' SESSION_USER is read into strCurAppRole before sp_setAppRole changes the connection's
        ' security context. The role and password are then sent as quoted literals.
        If strAppRole <> "" Then
            'get the current app role
            strSql2 = "SELECT SESSION_USER AS SESS_USER"
            da = New SqlDataAdapter(strSql2, conn)
            ds = New DataSet
            da.Fill(ds)

            MyData.GetFirstValue(ds, strCurAppRole)

            strSql2 = "sp_setAppRole " & MyData.SqlForString(strAppRole) & "," & MyData.SqlForString(strAppRolePassword)
            cmd = New SqlCommand(strSql2, conn)
            cmd.ExecuteNonQuery()
        End If

        ' Returns the affected-row count from ExecuteNonQuery, which is -1 for statements that
        ' change no rows, such as DDL.
        cmd = New SqlCommand(strSql, conn)
        intRows = cmd.ExecuteNonQuery()
        ' With fCloseConnection False the connection stays open in the ByRef variable, and closing
        ' it becomes the caller's job.
        If fCloseConnection Then
            conn.Close()
        End If
        Return intRows
    End Function
    Public Shared Function GetOleDbDataSet(ByVal strSQL As String, ByVal strConnKey As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByVal fCloseConnection As Boolean = True, Optional ByVal fConnKeyIsConnectionString As Boolean = False, Optional ByVal strAppRole As String = "", Optional ByVal strAppRolePassword As String = "", Optional ByVal fOpenOnSeparateThread As Boolean = False) As DataSet
        Dim da As SqlDataAdapter
        Dim ds As DataSet
        Dim cmd As SqlCommand
        Dim strConn As String
        Dim thConn As Thread
        Dim dteStart As DateTime = Nothing
        Dim colParams As Collection
        Dim strSql2 As String

        If fConnKeyIsConnectionString = False Then
            strConn = System.Configuration.ConfigurationManager.ConnectionStrings(strConnKey).ToString()
        Else
            strConn = strConnKey
        End If


        'open the connection to the 1 DB
        If (conn Is Nothing) Then
            conn = New SqlConnection(strConn)

            ' The string and the connection travel to the worker in a one-based VB Collection. The
            ' worker appends a failure as item 3.
            If fOpenOnSeparateThread Then
                'start a thread that opens the connection - keep waiting for up to 20 seconds
                thConn = New Thread(AddressOf OpenConnectionInChildThread)
                colParams = New Collection
                colParams.Add(strConn)
                colParams.Add(conn)

                thConn.Start(colParams)

                dteStart = Now
                ' The worker is polled every 300 ms. The loop ends when the open finishes, or at
                ' the first check that finds 20 whole seconds passed.
                Do While thConn.IsAlive
                    'see if the limit has elapsed before even bothering to query
                    If DateDiff(DateInterval.Second, dteStart, Now) >= 20 Then
                        Exit Do
                    End If
                    Thread.Sleep(300)
                Loop

                'if the thread is still alive, then abort it
                If thConn.IsAlive Then
                    ' On timeout, the worker is aborted and the connection closed and cleared
                    ' before the timeout is reported through MyFunctions.RaiseError.
                    thConn.Abort()
                    conn.Close()
                    conn = Nothing
                    MyFunctions.RaiseError("GetOleDbDataSet", "Timed out trying to open remote connection")
                End If
                ' A failed open comes back from the child thread as item 3 and is thrown here, as
                ' the same-thread open throws it.
                If colParams.Count > 2 Then
                    ' The caller's ByRef variable is cleared because the worker has already closed
                    ' that connection.
                    conn = Nothing
                    Throw CType(colParams(3), Exception)
                End If

            Else 'do it on the same thread'
                Try
                    conn.Open()
                Catch ex As Exception
                    conn.Close()
                    conn = Nothing
                    Throw
                End Try
            End If
        End If

        ' The role is applied on every call that names one, including calls that reuse an open
        ' connection. No SESSION_USER lookup comes first here.
        If strAppRole <> "" Then
            strSql2 = "sp_setAppRole " & MyData.SqlForString(strAppRole) & "," & MyData.SqlForString(strAppRolePassword)
            cmd = New SqlCommand(strSql2, conn)
            cmd.ExecuteNonQuery()
        End If

        ' Fill runs on the already open connection, and the adapter leaves it open. Closing
        ' therefore depends only on fCloseConnection.
        da = New SqlDataAdapter(strSQL, conn)
        ds = New DataSet
        da.Fill(ds)
        If fCloseConnection Then
            conn.Close()
        End If

        Return ds
    End Function
    ''' <summary>
    ''' This overload always opens its own connection from a literal connection string and always
    ''' closes it. The role is set only when both role and password are non-empty.
    ''' </summary>
    Public Shared Function GetOleDbDataSet(ByVal strSql As String, ByVal strConn As String, ByVal strAppRole As String, ByVal strAppRolePassword As String) As DataSet
        Dim da As SqlDataAdapter
        Dim ds As DataSet
        Dim cmd As SqlCommand
        Dim strSql2 As String

        'open the connection to the 1 DB
        Dim conn As SqlConnection
        conn = New SqlConnection(strConn)
        Try
            conn.Open()
        Catch ex As Exception
            conn.Close()
            conn = Nothing
            Throw
        End Try

        If strAppRole <> "" And strAppRolePassword <> "" Then
            strSql2 = "sp_setAppRole " & MyData.SqlForString(strAppRole) & "," & MyData.SqlForString(strAppRolePassword)
            cmd = New SqlCommand(strSql2, conn)
            cmd.ExecuteNonQuery()
        End If

        da = New SqlDataAdapter(strSql, conn)
        ds = New DataSet
        da.Fill(ds)
        conn.Close()

        Return ds
    End Function
    ''' <summary>
    ''' The conn taken from item 2 is the same object the caller is waiting on, so a successful Open
    ''' is visible there. Setting the local conn to Nothing affects only this thread's variable.
    ''' </summary>
    Private Shared Sub OpenConnectionInChildThread(ByVal objCollection As Object)
        Dim strConn As String
        Dim colParams As Collection
        Dim conn As SqlConnection	'reference to the global connection object

        colParams = objCollection
        strConn = colParams(1)
        conn = colParams(2)

        Try
            conn.Open()
        Catch ex As Exception
            conn.Close()
            conn = Nothing
            ' Thrown on this thread it would end the process, so the waiting caller throws it.
            colParams.Add(ex)
        End Try
    End Sub

        ''' <summary>
        ''' Same flow as GetOleDbDataSet without the threaded open or the cleanup on a failed open.
        ''' An exception from Open propagates unchanged.
        ''' </summary>
        Public Shared Function GetDataSet(ByVal strSQL As String, ByVal strConnKey As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByVal fCloseConnection As Boolean = True, Optional ByVal fConnKeyIsConnectionString As Boolean = False, Optional ByVal strAppRole As String = "", Optional ByVal strAppRolePassword As String = "") As DataSet
        Dim da As SqlDataAdapter
        Dim ds As DataSet
        Dim cmd As SqlCommand
        Dim strConn As String
        Dim strSql2 As String

        If fConnKeyIsConnectionString = False Then
            strConn = System.Configuration.ConfigurationManager.ConnectionStrings(strConnKey).ToString()
        Else
            strConn = strConnKey
        End If


        'open the connection to the 1 DB
        If (conn Is Nothing) Then
            conn = New SqlConnection(strConn)
            conn.Open()
        End If

        If strAppRole <> "" Then
            strSql2 = "sp_setAppRole " & MyData.SqlForString(strAppRole) & "," & MyData.SqlForString(strAppRolePassword)
            cmd = New SqlCommand(strSql2, conn)
            cmd.ExecuteNonQuery()
        End If

        da = New SqlDataAdapter(strSQL, conn)
        ds = New DataSet
        da.Fill(ds)
        If fCloseConnection Then
            conn.Close()
        End If

        Return ds
    End Function

    ''' <summary>
    ''' An unknown key leaves strConn as "" instead of throwing at the lookup. When a conn is passed
    ''' in, the key's value is not used at all.
    ''' </summary>
    Public Shared Function ExecNonQuery(ByVal strSQL As String, ByVal strConnKey As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByVal fCloseConnection As Boolean = True) As Integer
        Dim intRows As Integer
        Dim cmd As SqlCommand
        Dim strConn As String = ""

        If Not System.Configuration.ConfigurationManager.ConnectionStrings(strConnKey) Is Nothing Then
            strConn = System.Configuration.ConfigurationManager.ConnectionStrings(strConnKey).ToString()
        End If

        'open the connection to the 1 DB
        If (conn Is Nothing) Then
            conn = New SqlConnection(strConn)
            conn.Open()
        End If

        cmd = New SqlCommand(strSQL, conn)

        intRows = cmd.ExecuteNonQuery()

        If fCloseConnection Then
            conn.Close()
        End If
        Return intRows
    End Function

    ''' <summary>
    ''' Every statement runs in one transaction, in array order. Any failure rolls back all of them
    ''' and returns the message in strError rather than throwing. An empty array sets strError and
    ''' returns before any connection is opened.
    ''' </summary>
    Public Shared Sub ExecTransactionQueries(ByRef arrSql() As String, ByVal strConnKey As String, ByRef strError As String)
        Dim intRows As Integer
        Dim cmd As SqlCommand
        Dim cmds() As SqlCommand
        Dim strConn As String
        Dim strSql As String
        Dim conn As SqlConnection
        Dim lngSql As Long
        Dim transaction As SqlTransaction

        strError = ""
        If arrSql.Length = 0 Then
            strError = "no sql queries found"
            Exit Sub
        End If

        '*** First create all the queries
        strConn = System.Configuration.ConfigurationManager.ConnectionStrings(strConnKey).ToString()

        ' Open and BeginTransaction run before the Try. Their errors propagate as exceptions and
        ' are not written to strError.
        conn = New SqlConnection(strConn)
        conn.Open()
        transaction = conn.BeginTransaction()

        ' Each command must carry the transaction, because SqlClient refuses to run a command
        ' without it on a connection with a pending local transaction.
        ReDim cmds(arrSql.Length - 1)
        For lngSql = 0 To arrSql.Length - 1
            strSql = arrSql(lngSql)
            cmd = New SqlCommand(strSql, conn)
            cmd.Transaction = transaction
            cmds(lngSql) = cmd
        Next

        '*** Then Execute them
        Try
            For lngSql = 0 To arrSql.Length - 1
                intRows = cmds(lngSql).ExecuteNonQuery()
            Next
            transaction.Commit()
        Catch ex As Exception
            ' Inside the Catch, Err reflects the caught exception, so the message reads like
            ' "Error #5, <exception text>".
            strError = "Error #" & Err.Number & ", " & Err.Description
            transaction.Rollback()
        Finally
            ' The Finally closes the connection on both commit and rollback.
            conn.Close()
        End Try
    End Sub
    Public Shared Sub ExecStoredProc(ByVal strName As String, ByRef htParams As Hashtable, ByVal strConnKey As String)
        Dim strConn As String
        Dim conn As SqlConnection
        Dim cmd As SqlCommand
        Dim parm As SqlParameter

        strConn = System.Configuration.ConfigurationManager.ConnectionStrings(strConnKey).ToString()

        conn = New SqlConnection(strConn)
        cmd = New SqlCommand(strName, conn)
        cmd.CommandType = CommandType.StoredProcedure

        conn.Open()

        SqlCommandBuilder.DeriveParameters(cmd)

        ' For SQLClient Command objects
        For Each parm In cmd.Parameters
            ' Only parameters the caller can supply are filled. Those not found in htParams keep
            ' their derived defaults, and output values are not copied back to htParams.
            If IsInputParam(parm) Then
                If htParams.ContainsKey(LCase(parm.ParameterName)) Then
                    parm.Value = htParams(LCase(parm.ParameterName))
                End If
            End If
        Next

        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub
    ''' <summary>
    ''' Output and ReturnValue parameters are excluded, so the procedure's return-value slot is
    ''' never assigned from htParams.
    ''' </summary>
    Private Shared Function IsInputParam(ByRef parm As SqlParameter) As Boolean
        If (parm.Direction = ParameterDirection.Input Or parm.Direction = ParameterDirection.InputOutput) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' strConn here is a full connection string, not a config key. The new connection goes back
    ''' through ByRef conn and the open reader through rdr. Nothing here closes either, so the
    ''' caller must close the reader and the connection after reading.
    ''' </summary>
    Public Shared Sub ExecStoredProc(ByVal strName As String, ByRef htParams As Hashtable, ByRef conn As SqlConnection, ByRef rdr As SqlDataReader, ByVal strConn As String)
        Dim cmd As SqlCommand
        Dim parm As SqlParameter

        conn = New SqlConnection(strConn)
        cmd = New SqlCommand(strName, conn)
        cmd.CommandType = CommandType.StoredProcedure

        conn.Open()

        SqlCommandBuilder.DeriveParameters(cmd)

        ' For SQLClient Command objects
        For Each parm In cmd.Parameters
            If IsInputParam(parm) Then
                If htParams.ContainsKey(LCase(parm.ParameterName)) Then
                    parm.Value = htParams(LCase(parm.ParameterName))
                End If
            End If
        Next

        rdr = cmd.ExecuteReader()
    End Sub
End Class
