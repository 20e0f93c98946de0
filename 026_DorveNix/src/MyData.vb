' Builds T-SQL text fragments, reads typed values out of ADO.NET rows and runs queries,
' non-queries, transactions and stored procedures against SQL Server. Connection strings are
' looked up by key in the configuration file's connection strings or passed in directly, depending
' on the overload and its flags. Most executors take an optional ByRef connection: when it is
' Nothing they create and open one and hand it back through that parameter, so with
' fCloseConnection False a caller can pass it to the next call and keep the same session,
' including any application role set by sp_setAppRole. The row readers (GetFirstRow,
' GetFirstValue, GetDBValue and the typed variants) sit on top of the returned DataSets and turn
' DBNull into "", False or Nothing.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Xml

Public Class MyData


    Private Shared Function AddParam(ByVal strName As String, ByVal strValue As String, Optional ByVal fNoBlankValue As Boolean = True, Optional ByVal fPreceedWithComma As Boolean = True) As String
        'returns a string in the format field = value (for use in sp params)
        If strValue = "" And fNoBlankValue = True Then
            Return "" 'save to return a zero-length string
        Else
            If fPreceedWithComma = True Then
                Return "," & strName & "=" & SqlForString(strValue)
            Else
                Return strName & "=" & SqlForString(strValue)
            End If
        End If
    End Function

    Private Shared Function AddParam(ByVal strName As String, ByVal lngValue As Integer, Optional ByVal fPreceedWithComma As Boolean = True) As String
        If fPreceedWithComma = True Then
            Return "," & strName & "=" & CStr(lngValue)
        Else
            Return strName & "=" & CStr(lngValue)
        End If
    End Function


    ''' <summary>
    ''' Wraps the value in single quotes and doubles each embedded quote so it stays one T-SQL
    ''' string literal: ab'c becomes 'ab''c'. Only when fNullForBlankString is True does an empty
    ''' value become the bare word NULL instead of ''.
    ''' </summary>
    Public Shared Function SqlForString(ByVal str, Optional ByVal fNullForBlankString = False)
        'format a string value for a query, escaping internal quotes, etc.
        If str = "" And fNullForBlankString Then
            Return "NULL"
        Else
            Return "'" & Replace(CStr(str), "'", "''") & "'"
        End If
    End Function

    ''' <summary>
    ''' Reads a named column as text, with DBNull mapped to "" by the Object overload.
    ''' </summary>
    Public Shared Function GetDBValue(ByRef rw As DataRow, ByVal strField As String) As String
        Return GetDBValue(rw(strField))
    End Function
    ''' <summary>
    ''' DBNull reads as False; any other value goes through CBool, so a bit column, a nonzero number
    ''' or the text "True" all give True.
    ''' </summary>
    Public Shared Function GetBoolDBValue(ByRef rw As DataRow, ByVal strField As String) As Boolean
        If IsDBNull(rw(strField)) Then
            Return False
        Else
            Return CBool(rw(strField))
        End If
    End Function

    ''' <summary>
    ''' Returns the column's bytes, or Nothing for DBNull; a value that is not a Byte array makes
    ''' the cast throw InvalidCastException.
    ''' </summary>
    Public Shared Function GetBinaryDBValue(ByRef rw As DataRow, ByVal strField As String) As Byte()
        If IsDBNull(rw(strField)) Then
            Return Nothing
        Else
            Return CType(rw(strField), Byte())
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for DBNull, for empty text and when MyXmlFunctions.LoadXmlDoc reports False,
    ''' so callers need only a Nothing check.
    ''' </summary>
    Public Shared Function GetXmlDBValue(ByRef rw As DataRow, ByVal strField As String) As XmlDocument
        Dim strXml As String, xmlDoc As XmlDocument

        If IsDBNull(rw(strField)) Then
            Return Nothing
        End If

        xmlDoc = Nothing
        strXml = GetDBValue(rw, strField)
        If strXml <> "" Then
            ' xmlDoc is returned only when LoadXmlDoc reports True; otherwise control falls
            ' through to the final Return Nothing.
            If MyXmlFunctions.LoadXmlDoc(strXml, xmlDoc, False) Then
                Return xmlDoc
            End If
        Else
            'xmlDoc remains nothing
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' On DBNull returns False and leaves lngValue as the caller set it. Otherwise CLng converts,
    ''' rounding fractions to even (2.5 gives 2, 3.5 gives 4) and throwing on non-numeric text or
    ''' values outside the Long range.
    ''' </summary>
    Public Shared Function GetLongDBValue(ByRef rw As DataRow, ByVal strField As String, ByRef lngValue As Long) As Boolean
        If IsDBNull(rw(strField)) Then
            Return False
        Else
            lngValue = CLng(rw(strField))
            Return True
        End If
    End Function

    ''' <summary>
    ''' For DBNull the error goes through MyFunctions.RaiseError; the CLng below would throw on
    ''' DBNull anyway, so no number is ever returned for a NULL cell.
    ''' </summary>
    Public Shared Function GetLongDBValue(ByRef rw As DataRow, ByVal strField As String) As Long
        Dim lngValue As Long
        If IsDBNull(rw(strField)) Then
            MyFunctions.RaiseError("MyData", "GetLongDBValue", "NULL value found")
        End If
        lngValue = CLng(rw(strField))
        Return lngValue
    End Function

    ''' <summary>
    ''' Positional read; GetFirstValue uses it with index 0.
    ''' </summary>
    Public Shared Function GetDBValue(ByRef rw As DataRow, ByVal intIndex As Integer) As String
        Return GetDBValue(rw(intIndex))
    End Function


    ''' <summary>
    ''' DBNull gives ""; anything else goes through CStr, so numbers and dates come back in the
    ''' current culture's text form.
    ''' </summary>
    Public Shared Function GetDBValue(ByRef value) As String
        If IsDBNull(value) Then
            Return ""
        Else
            Return CStr(value)
        End If
    End Function


    ''' <summary>
    ''' Same DBNull rule for an open SqlDataReader. The name is resolved to an ordinal first, and
    ''' GetOrdinal throws IndexOutOfRangeException for an unknown column.
    ''' </summary>
    Private Shared Function GetDBValue(ByRef rdr As SqlDataReader, ByVal strField As String) As String
        Dim ord As Integer

        ord = rdr.GetOrdinal(strField)
        If IsDBNull(rdr.GetValue(ord)) Then
            Return ""
        Else
            Return CStr(rdr.GetValue(ord))
        End If

    End Function

    ''' <summary>
    ''' rw is cleared first, so a False result never leaves a row from an earlier call. Example:
    ''' with two tables, intTableIndex 2 gives False because Count 2 is not greater than 2.
    ''' </summary>
    Public Shared Function GetFirstRow(ByVal ds As DataSet, ByRef rw As DataRow, Optional ByVal intTableIndex As Integer = 0) As Boolean
        Dim dt As DataTable
        rw = Nothing

        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 And intTableIndex >= 0 AndAlso ds.Tables.Count > intTableIndex Then
            dt = ds.Tables(intTableIndex)
            If dt.Rows.Count > 0 Then
                rw = dt.Rows(0)
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns row 0 of table 0, or Nothing when ds is Nothing, has no tables or its first table is
    ''' empty.
    ''' </summary>
    Public Shared Function GetFirstRow(ByVal ds As DataSet) As DataRow
        Dim rw As DataRow = Nothing
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            rw = ds.Tables(0).Rows(0)
        End If
        Return rw
    End Function

    ''' <summary>
    ''' True means a row exists, not that the value is non-empty: a DBNull cell still gives True
    ''' with strValue "". On False strValue is left unchanged.
    ''' </summary>
    Public Shared Function GetFirstValue(ByVal ds As DataSet, ByRef strValue As String) As Boolean
        Dim rw As DataRow

        rw = GetFirstRow(ds)
        If rw IsNot Nothing Then
            strValue = GetDBValue(rw, 0)
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function GetFirstValue(ByVal ds As DataSet, ByRef lngValue As Long) As Boolean
        'Retruns true if the dataset has at least one row, and if the value in the
        ' first column in the first row parses OK into a integer
        Dim rw As DataRow

        rw = GetFirstRow(ds)
        If rw IsNot Nothing Then
            ' The cell is turned into text first, so MyFunctions.GetLong sees "" for a DBNull
            ' cell.
            If MyFunctions.GetLong(GetDBValue(rw, 0), lngValue) Then
                Return True
            End If
        End If
        Return False 'an invalid value counts as notfound
    End Function


    ''' <summary>
    ''' Returns Nothing rather than an empty collection when the first table has no rows, so callers
    ''' must check before looping.
    ''' </summary>
    Public Shared Function GetRows(ByVal ds As DataSet) As DataRowCollection
        Dim rwCol As DataRowCollection = Nothing
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            rwCol = ds.Tables(0).Rows
        End If
        Return rwCol
    End Function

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
    ''' Returns ExecuteNonQuery's count, which is -1 for statements that report no row count. With
    ''' fConnKeyIsConnectionString False, a key missing from configuration makes ConnectionStrings
    ''' return Nothing and ToString throw NullReferenceException.
    ''' </summary>
    Public Shared Function ExecOleDbNonQuery(ByVal strSql As String, ByVal strConnKey As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByVal fCloseConnection As Boolean = True, Optional ByVal fConnKeyIsConnectionString As Boolean = False, Optional ByVal strAppRole As String = "", Optional ByVal strAppRolePassword As String = "") As Integer
        Dim intRowsAffected As Integer, strCn As String = ""
        If fConnKeyIsConnectionString = False Then
            strCn = ConfigurationManager.ConnectionStrings(strConnKey).ToString
        Else
            strCn = strConnKey
        End If
        ' A connection passed in is used as it stands; only one created here is opened and
        ' returned through the ByRef parameter.
        If conn Is Nothing Then
            conn = New SqlConnection(strCn)
            Try
                conn.Open()
            Catch ex As Exception
                ' A failed Open closes the new connection and sets the ByRef to Nothing before
                ' rethrowing, so the caller never gets it back.
                conn.Close()
                conn = Nothing
                Throw
            End Try
        End If

        ' The role is activated on this connection before strSql runs, so strSql executes with the
        ' role's permissions.
        If strAppRole <> "" Then
            Dim strSESS As String = "SELECT SESSION_USER AS SESS_USER"
            Dim da As New SqlDataAdapter(strSESS, conn)
            Dim ds As New DataSet
            Dim SESS_USER As String = ""
            da.Fill(ds)
            GetFirstValue(ds, SESS_USER)
            Dim strSql1 As String = "sp_setAppRole " & SqlForString(strAppRole) & "," & SqlForString(strAppRolePassword)
            Dim cmd1 As New SqlCommand(strSql1, conn)
            cmd1.ExecuteNonQuery()
        End If

        Dim cmd As New SqlCommand(strSql, conn)
        intRowsAffected = cmd.ExecuteNonQuery
        ' With fCloseConnection False the connection stays open for a later call, and closing it
        ' becomes the caller's job.
        If fCloseConnection = True Then conn.Close()
        Return intRowsAffected
    End Function

    ''' <summary>
    ''' Always opens its own connection from a literal connection string and closes it after
    ''' filling. The role is set only when both role and password are non-empty, whereas the other
    ''' overloads test the role alone.
    ''' </summary>
    Public Shared Function GetOleDbDataSet(ByVal strSql As String, ByVal strConn As String, ByVal strAppRole As String, ByVal strAppRolePassword As String) As DataSet

        Dim ds As DataSet
        Dim conn As New SqlConnection(strConn)
        Try
            conn.Open()
        Catch ex As Exception
            conn.Close()
            conn = Nothing
            Throw
        End Try

        If strAppRole <> "" And strAppRolePassword <> "" Then
            Dim strSql1 As String = "sp_setAppRole " & SqlForString(strAppRole) & "," & SqlForString(strAppRolePassword)
            Dim cmd1 As New SqlCommand(strSql1, conn)
            cmd1.ExecuteNonQuery()
        End If

        Dim da As New SqlDataAdapter(strSql, conn)
        ds = New DataSet()
        da.Fill(ds)
        conn.Close()
        Return ds
    End Function
    Public Shared Function GetOleDbDataSet(ByVal strSQL As String, ByVal strConnKey As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByVal fCloseConnection As Boolean = True, Optional ByVal fConnKeyIsConnectionString As Boolean = False, Optional ByVal strAppRole As String = "", Optional ByVal strAppRolePassword As String = "", Optional ByVal fOpenOnSeparateThread As Boolean = False) As DataSet
        Dim da As SqlDataAdapter
        Dim ds As DataSet
        Dim strCn As String
        If fConnKeyIsConnectionString = False Then
            strCn = ConfigurationManager.ConnectionStrings(strConnKey).ToString
        Else
            strCn = strConnKey
        End If
        If conn Is Nothing Then
            conn = New SqlConnection(strCn)
            ' The polling below waits on OpenConnectionInChildThread, which opens the same
            ' SqlConnection object that conn refers to.
            If fOpenOnSeparateThread = True Then

                'An error may cause a programmer to restart the app (VS2005).  VS2005
                'will not abort a second thread.  When the user next attempts to connect
                'to the remote database, the app will hang.

                'When the app is restarted, the possible presence of a hanging thread 
                'ruins the stability of the restarted app. By attempting to open the 
                'connection in another thread, we can always temrinate that thread on 
                'exit.

                'To use this option, project | LogViewer.NET | Properties | Debug |
                'Enable Visual Studio Hosting Process  must be unchecked

                Dim threadKey As New Threading.ParameterizedThreadStart(AddressOf OpenConnectionInChildThread)
                ' The Collection carries the connection string as Item(1) and this same conn as
                ' Item(2); the child may append an exception as Item(3).
                Dim thIsAliveChild As New Threading.Thread(AddressOf OpenConnectionInChildThread)
                Dim colParams As New Collection
                colParams.Add(strCn)
                colParams.Add(conn)

                thIsAliveChild.Start(colParams)


                ' Checks every 300 ms whether the child has finished and stops once DateDiff
                ' reports 20 or more seconds since the start.
                Dim datLoopStart As DateTime = Now
                Dim fLoop As Boolean = True
                Do While fLoop = True
                    If thIsAliveChild.IsAlive = False Then
                        fLoop = False
                    Else
                        If DateDiff(DateInterval.Second, datLoopStart, Now) >= 20 Then
                            fLoop = False
                        Else
                            Threading.Thread.Sleep(300)
                        End If
                    End If
                Loop
                ' Still running after the wait counts as a timeout: the thread is aborted, the
                ' connection dropped and the error raised through MyFunctions.RaiseError.
                If thIsAliveChild.IsAlive = True Then
                    thIsAliveChild.Abort()
                    conn.Close()
                    conn = Nothing
                    MyFunctions.RaiseError("GetOleDbDataSet", "Timed out trying to open remote connection")
                End If
                ' A failed open comes back from the child thread as Item(3) and is thrown here, as
                ' the same-thread open throws it.
                If colParams.Count > 2 Then
                    conn = Nothing
                    Throw CType(colParams.Item(3), Exception)
                End If


            Else
                ' Same-thread open, with the same close-and-clear-before-rethrow handling as
                ' ExecOleDbNonQuery.
                Try
                    conn.Open()
                Catch ex As Exception
                    conn.Close()
                    conn = Nothing
                    Throw
                End Try
            End If
        End If
        ' The role is set whenever strAppRole is non-empty, even when the password is "".
        If strAppRole <> "" Then
            Dim strSql1 As String = "sp_setAppRole " & SqlForString(strAppRole) & "," & SqlForString(strAppRolePassword)
            Dim cmd1 As New SqlCommand(strSql1, conn)
            cmd1.ExecuteNonQuery()
        End If
        da = New SqlDataAdapter(strSQL, conn)
        ds = New DataSet()
        da.Fill(ds)

        If fCloseConnection = True Then conn.Close()
        Return ds
    End Function

    ''' <summary>
    ''' Thread entry point, receiving the Collection built by GetOleDbDataSet as an Object.
    ''' </summary>
    Private Shared Sub OpenConnectionInChildThread(ByVal objCollection As Object)
        Dim colParam As Collection
        Dim strCn As Object
        Dim ocConn As SqlConnection

        colParam = CType(objCollection, Collection)
        With colParam

            strCn = .Item(1)
            ocConn = CType(.Item(2), SqlConnection)

        End With
        ' The caller always puts a fresh connection in Item(2), so a new one is made here only if
        ' Item(2) holds Nothing.
        If ocConn Is Nothing Then ocConn = New SqlConnection(CStr(strCn))
        Try
            ocConn.Open()
        Catch ex As Exception
            ocConn.Close()
            ' Clearing ocConn affects only this local; the Collection and the caller still hold
            ' the same connection object.
            ocConn = Nothing
            ' Thrown on this thread it would end the process, so the waiting caller throws it.
            colParam.Add(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the main GetOleDbDataSet without the child-thread option. A failed Open here
    ''' propagates with the new SqlConnection already stored in the ByRef parameter.
    ''' </summary>
    Public Shared Function OLD_GetDataSet(ByVal strSQL As String, ByVal strConnKey As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByVal fCloseConnection As Boolean = True, Optional ByVal fConnKeyIsConnectionString As Boolean = False, Optional ByVal strAppRole As String = "", Optional ByVal strAppRolePassword As String = "") As DataSet
        Dim da As SqlDataAdapter
        Dim ds As DataSet
        Dim strCn As String
        If fConnKeyIsConnectionString = False Then
            strCn = ConfigurationManager.ConnectionStrings(strConnKey).ToString
        Else
            strCn = strConnKey
        End If
        If conn Is Nothing Then
            conn = New SqlConnection(strCn)
            conn.Open()
        End If
        If strAppRole <> "" Then
            Dim strSql1 As String = "sp_setAppRole " & SqlForString(strAppRole) & "," & SqlForString(strAppRolePassword)
            Dim cmd As New SqlCommand(strSql1, conn)
            cmd.ExecuteNonQuery()
        End If
        da = New SqlDataAdapter(strSQL, conn)
        ds = New DataSet()
        da.Fill(ds)
        If fCloseConnection = True Then conn.Close()
        Return ds
    End Function

    ''' <summary>
    ''' Takes the connection string itself rather than a configuration key and never sets an
    ''' application role.
    ''' </summary>
    Public Shared Function GetDataSet(ByVal strSQL As String, ByVal strConn As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByVal fCloseConnection As Boolean = True) As DataSet
        Dim da As SqlDataAdapter
        Dim ds As DataSet

        If conn Is Nothing Then
            conn = New SqlConnection(strConn)
            conn.Open()
        End If
        da = New SqlDataAdapter(strSQL, conn)
        ds = New DataSet()
        da.Fill(ds)
        If fCloseConnection = True Then conn.Close()
        Return ds
    End Function

    ''' <summary>
    ''' Like GetDataSet, but returns the affected-row count from ExecuteNonQuery.
    ''' </summary>
    Public Shared Function ExecNonQuery(ByVal strSQL As String, ByVal strConnString As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByVal fCloseConnection As Boolean = True) As Integer
        Dim cmd As SqlCommand, intRows As Integer
        If conn Is Nothing Then
            conn = New SqlConnection(strConnString)
            conn.Open()
        End If
        cmd = New SqlCommand(strSQL, conn)
        intRows = cmd.ExecuteNonQuery()
        If fCloseConnection = True Then conn.Close()
        Return intRows
    End Function

    ''' <summary>
    ''' The explicit connection string takes priority; the key is looked up only when the string is
    ''' "" and the key is not. A key missing from configuration leaves strCn "", and Open then
    ''' throws InvalidOperationException.
    ''' </summary>
    Public Overloads Shared Function OLD_ExecNonQuery(ByVal strSQL As String, ByVal strConnString As String, ByVal strConnKey As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByVal fCloseConnection As Boolean = True) As Integer
        Dim cmd As SqlCommand, intRows As Integer, strCn As String
        strCn = strConnString
        If strConnKey <> "" And strConnString = "" Then
            If ConfigurationManager.ConnectionStrings(strConnKey) IsNot Nothing Then
                strCn = ConfigurationManager.ConnectionStrings(strConnKey).ToString
            End If
        End If

        If conn Is Nothing Then
            conn = New SqlConnection(strCn)
            conn.Open()
        End If
        cmd = New SqlCommand(strSQL, conn)
        intRows = cmd.ExecuteNonQuery()
        If fCloseConnection = True Then conn.Close()
        Return intRows
    End Function

    ''' <summary>
    ''' Runs every statement in one transaction, so either all of them commit or all are rolled
    ''' back. Errors inside the run come back in strError, which is "" on success, instead of being
    ''' thrown; an empty array sets strError without opening any connection.
    ''' </summary>
    Public Shared Sub ExecTransactionQueries(ByRef arrSql() As String, ByVal strConnKey As String, ByRef strError As String)
        Dim i As Long, arrCmd() As SqlCommand, strSql As String, cmd As SqlCommand, conn As SqlConnection, strCn As String

        strError = ""
        If arrSql.Length = 0 Then
            strError = "no sql queries found"
            Exit Sub
        End If
        ' The configuration lookup, the Open and BeginTransaction happen before the Try, so their
        ' failures throw to the caller instead of landing in strError.
        strCn = ConfigurationManager.ConnectionStrings(strConnKey).ToString
        conn = New SqlConnection(strCn)
        conn.Open()

        Dim trans As SqlTransaction = conn.BeginTransaction()
        ' Every command is built and enlisted in trans before any runs; SqlClient rejects commands
        ' on a connection with a pending local transaction unless their Transaction is set.
        ReDim arrCmd(0 To arrSql.Length - 1)

        For i = 0 To arrSql.Length - 1
            strSql = arrSql(CInt(i))
            cmd = New SqlCommand(strSql, conn)
            cmd.Transaction = trans
            arrCmd(CInt(i)) = cmd
        Next

        Try
            For i = 0 To arrSql.Length - 1
                arrCmd(CInt(i)).ExecuteNonQuery()
            Next
            trans.Commit()
        Catch ex As Exception
            ' Inside a Catch, VB fills Err.Number and Err.Description from the caught exception.
            strError = "Error #" & Err.Number & ", " & Err.Description
            trans.Rollback()
        Finally
            conn.Close()
        End Try

    End Sub
    ''' <summary>
    ''' DeriveParameters asks the server for the procedure's parameter list, which is why the
    ''' connection is opened before it.
    ''' </summary>
    Public Overloads Shared Sub ExecStoredProc(ByVal strName As String, ByRef htParams As Hashtable, ByVal strConnKey As String)
        Dim cmd As SqlCommand, conn As SqlConnection, strCn As String, prm As SqlParameter

        'execute a store procedure, passing parameters for each key in htParams
        strCn = ConfigurationManager.ConnectionStrings(strConnKey).ToString
        conn = New SqlConnection(strCn)
        cmd = New SqlCommand(strName, conn)
        cmd.CommandType = CommandType.StoredProcedure
        conn.Open()
        SqlCommandBuilder.DeriveParameters(cmd)
        For Each prm In cmd.Parameters
            If IsInputParam(prm) = True Then
                ' Derived names include the "@" prefix and are lowercased here, so htParams keys
                ' must look like "@id". A parameter with no matching key is left without a value.
                If htParams.ContainsKey(LCase(prm.ParameterName)) Then
                    prm.Value = htParams(LCase(prm.ParameterName))
                End If
            End If
        Next
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    Private Shared Function IsInputParam(ByRef parm As SqlParameter) As Boolean
        If parm.Direction = ParameterDirection.Input Or parm.Direction = ParameterDirection.InputOutput Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Always creates a new connection, overwriting whatever conn held, and returns it still open
    ''' together with the reader; the caller must close both.
    ''' </summary>
    Public Overloads Shared Sub ExecStoredProc(ByVal strName As String, ByRef htParams As Hashtable, ByRef conn As SqlConnection, ByRef rdr As SqlDataReader, ByVal strConn As String)
        Dim cmd As SqlCommand, prm As SqlParameter

        'execute a store procedure, passing parameters for each key in htParams
        conn = New SqlConnection(strConn)
        cmd = New SqlCommand(strName, conn)
        cmd.CommandType = CommandType.StoredProcedure
        conn.Open()
        SqlCommandBuilder.DeriveParameters(cmd)
        For Each prm In cmd.Parameters
            If IsInputParam(prm) = True Then
                If htParams.ContainsKey(LCase(prm.ParameterName)) Then
                    prm.Value = htParams(LCase(prm.ParameterName))
                End If
            End If
        Next
        rdr = cmd.ExecuteReader()
    End Sub
End Class
