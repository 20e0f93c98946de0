''' <summary>
''' Runs SQL against a SQL Server instance for a configuration tool: it executes scripts, collects
''' single-value results, checks whether a table or database exists, and finds the folder that holds
''' the master database files. The constructor stores the server, database and application-role
''' settings and builds the role-based connection string once. Each script or table method then
''' picks a path: a trusted connection (the listener string passed in, or one built from the stored
''' server and database), or the stored string together with the app role credentials. Every public
''' method clears its ByRef outputs first, reports failure through a False return plus error text,
''' and hands the actual database work to MyData. The two server-level checks take the server name
''' as an argument and do not use the stored settings.
''' </summary>
Class CDb
    ''' <summary>
    ''' Set only in New, so changing the public fields afterwards does not change the connection
    ''' used by the app-role path.
    ''' </summary>
    Private m_strConn As String = ""
    Public m_strAppRole As String = ""
    Public m_strAppRolePassword As String = ""
    Public m_strDbName As String = ""
    Public m_strSqlServerName As String = ""

    Public Sub New(ByVal strAppRole As String, ByVal strAppRolePassword As String, ByVal strDbName As String, _
                ByVal strSqlServerName As String)

        m_strAppRole = strAppRole
        m_strAppRolePassword = strAppRolePassword
        m_strDbName = strDbName
        m_strSqlServerName = strSqlServerName

        '---- compute db connection string
        m_strConn = GetOleDbConnString()

    End Sub

    ''' <summary>
    ''' For server "SRV" and database "Cfg" this yields
    ''' "Server=SRV;Database=Cfg;Trusted_Connection=yes;Connect Timeout=15;Pooling=False", which is
    ''' the string used on every non-trusted path.
    ''' </summary>
    Private Function GetOleDbConnString() As String
        Dim strConn As String
        strConn = "Server=" & m_strSqlServerName & ";Database=" & m_strDbName & _
            ";Trusted_Connection=yes" & ";Connect Timeout=15;Pooling=False"
        Return strConn
    End Function

    ''' <summary>
    ''' Same server and database as the stored string but without the timeout and pooling settings;
    ''' it is the default trusted target when a caller gives no listener connection string.
    ''' </summary>
    Private Function GetTrustedConnString() As String
        Dim strConn As String
        strConn = "Server=" & m_strSqlServerName & ";Database=" & m_strDbName & _
            ";Trusted_Connection=yes"
        Return strConn
    End Function

    ''' <summary>
    ''' True means the statement ran without an exception. The listener string is chosen before the
    ''' SQL is checked, so empty SQL still fails with "sql is required" whichever connection was
    ''' requested.
    ''' </summary>
    Public Function ExecDbScript( _
            ByVal strSql As String, _
            ByVal fUseTrustedConnection As Boolean, _
            ByRef strDbError As String, _
            Optional ByVal strNornetroListenerConnString As String = "") _
            As Boolean

        Dim strListenerConnString As String

        strDbError = ""

        If (strNornetroListenerConnString = "") Then

            '---- use the same db connection
            strListenerConnString = GetTrustedConnString()

        Else

            '---- use the passed in connection string
            strListenerConnString = strNornetroListenerConnString

        End If

        '---- if we have no sql, then done
        If (strSql = "") Then
            strDbError = "sql is required"
            Return False
        End If

        ' The listener string is used only on the trusted branch, and no role is applied there.
        ' Otherwise the stored string is paired with the app role. Each branch prefixes its error
        ' text differently, so a caller can tell from the message which path failed.
        If (fUseTrustedConnection) Then

            Try
                MyData.ExecOleDbNonQuery(strSql, strListenerConnString, Nothing, True, True)

            Catch ex As Exception
                strDbError = "ExecNonQuery Exception: " & ex.Message
                Return (False)
            End Try

        Else

            Try
                MyData.ExecOleDbNonQuery(strSql, _
                    m_strConn, Nothing, True, True, m_strAppRole, m_strAppRolePassword)

            Catch ex As Exception
                strDbError = "ExecOleDbNonQuery Exception: " & ex.Message
                Return (False)
            End Try

        End If

        Return True

    End Function

    ''' <summary>
    ''' The result joins the first column of the first row of each returned table, one value per
    ''' line, and skips empty values. For example, tables whose first values are "A", "" and "B"
    ''' give "A", a line break, "B" and a line break. The text always ends with a line break when it
    ''' is not empty.
    ''' </summary>
    Public Function ExecDbScriptWithSingleColResult( _
            ByVal strSql As String, _
            ByVal fUseTrustedConnection As Boolean, _
            ByRef strResult As String, _
            ByRef strDbError As String, _
            Optional ByVal strNornetroListenerConnString As String = "") _
            As Boolean

        Dim ds As DataSet
        Dim nTable As Integer
        Dim row As DataRow
        Dim strListenerConnString As String
        Dim sb As Text.StringBuilder

        strResult = ""
        strDbError = ""

        If (strNornetroListenerConnString = "") Then

            '---- use the same db connection
            strListenerConnString = GetTrustedConnString()

        Else

            '---- use the passed in connection string
            strListenerConnString = strNornetroListenerConnString

        End If

        '---- if we have no sql, then done
        If (strSql = "") Then
            strDbError = "sql is required"
            Return False
        End If

        ds = Nothing

        If (fUseTrustedConnection) Then

            Try
                ds = MyData.GetDataSet(strSql, strListenerConnString, Nothing, True, True, "", "")

            Catch ex As Exception
                strDbError = "GetDataSet Exception: " & ex.Message
                Return (False)
            End Try

        Else

            Try
                ds = MyData.GetOleDbDataSet(strSql, m_strConn, m_strAppRole, m_strAppRolePassword)

            Catch ex As Exception
                strDbError = "GetOleDbDataSet Exception: " & ex.Message
                Return (False)
            End Try

        End If

        sb = New Text.StringBuilder()

        If (ds.Tables.Count > 0) Then
            For nTable = 0 To ds.Tables.Count - 1

                Dim strThisValue As String

                row = Nothing
                ' If GetFirstRow returns False for a table, that table adds nothing to the result
                ' and the loop moves on to the next one.
                If (MyData.GetFirstRow(ds, row, nTable)) Then

                    '---- grab the first col of the first row of every table
                    strThisValue = MyData.GetDBValue(row, 0)
                    If (strThisValue <> "") Then
                        sb.AppendLine(strThisValue)
                    End If
                End If
            Next
        End If

        strResult = sb.ToString()
        sb = Nothing

        Return True

    End Function

    ''' <summary>
    ''' The return value reports only whether the check could run. The answer is in fExists, which
    ''' becomes True only when the count is above zero.
    ''' </summary>
    Public Function CheckIfTableExists( _
            ByVal strTableName As String, _
            ByVal fUseTrustedConnection As Boolean, _
            ByRef fExists As Boolean, _
            ByRef strDbError As String, _
            Optional ByVal strNornetroListenerConnString As String = "", _
            Optional ByVal strNornetroListenerDbName As String = "") _
            As Boolean

        Dim ds As DataSet
        Dim lCount As Int64
        Dim strSql As String
        Dim strListenerConnString As String
        Dim strListenerDbName As String


        strDbError = ""
        fExists = False

        If (strNornetroListenerConnString = "") Then

            '---- use the same db connection
            strListenerConnString = GetTrustedConnString()
            strListenerDbName = m_strDbName

        Else

            '---- use the passed in connection string
            strListenerConnString = strNornetroListenerConnString
            strListenerDbName = strNornetroListenerDbName

            ' With a custom listener string, the database name must also be supplied because the
            ' query names the database explicitly. This check comes before the table-name check,
            ' so it is the error reported when both values are missing.
            If (strListenerDbName = "") Then
                strDbError = "NORNETROListener db name is required"
                Return False
            End If

        End If

        '---- if we have no table name, we fail
        If (strTableName = "") Then
            strDbError = "table name is required"
            Return False
        End If

        ' Closing brackets in the database name are doubled so that it stays one bracketed
        ' identifier, e.g. "a]b" becomes "[a]]b]". xtype 'u' limits the match to user tables, and
        ' the table name is quoted through MyData.SqlForString.
        strSql = "SELECT Count(name) FROM [" & Replace(strListenerDbName, "]", "]]") & _
            "]..sysobjects WHERE xtype='u' AND name=" & MyData.SqlForString(strTableName, False)

        ds = Nothing

        If (fUseTrustedConnection) Then

            Try
                ds = MyData.GetDataSet(strSql, _
                    strListenerConnString, Nothing, True, True, "", "")

            Catch ex As Exception
                strDbError = "GetDataSet Exception: " & ex.Message
                Return (False)
            End Try

        Else

            Try
                ds = MyData.GetOleDbDataSet(strSql, _
                    m_strConn, m_strAppRole, m_strAppRolePassword)

            Catch ex As Exception
                strDbError = "GetOleDbDataSet Exception: " & ex.Message
                Return (False)
            End Try

        End If

        ' If no value can be read, fExists stays False but the method still returns True.
        If (MyData.GetFirstValue(ds, lCount)) Then

            If (lCount > 0) Then
                fExists = True
            End If
        End If

        ds = Nothing

        Return True

    End Function

    ''' <summary>
    ''' The connection names only the server, with no database, and uses a trusted connection. The
    ''' folder comes from the physical file name that master.sys.master_files reports for the file
    ''' named 'master'.
    ''' </summary>
    Public Function GetSqlDataPath( _
            ByVal strSqlServerName As String, _
            ByRef strPath As String, _
            ByRef strDbError As String) _
            As Boolean

        strPath = ""
        strDbError = ""

        '---- must have a servername
        If (strSqlServerName = "") Then
            strDbError = "sql server name is required"
            Return False
        End If

        '---- get the directory where the master database is placed (we'll give 
        '---- our new database its left company, though some companies may want 
        '---- to carefully plan future database file placement)
        Dim strConn As String
        Dim strSql As String
        Dim ds As DataSet
        Dim row As DataRow
        Dim strPhysicalName As String


        strConn = "Server=" & strSqlServerName & ";Trusted_Connection=yes"
        strSql = "SELECT physical_name FROM master.sys.master_files WHERE name='master'"

        Try
            ds = MyData.GetDataSet(strSql, strConn, Nothing, True, True, "", "")

        Catch ex As Exception
            strDbError = "GetDataSet Exception: " & ex.Message
            Return (False)
        End Try

        row = Nothing
        If (MyData.GetFirstRow(ds, row, 0)) Then

            strPhysicalName = MyData.GetDBValue(row, "physical_name")
            ' MyFunctions.FilePathOnly reduces the file name to its folder part. For example, a
            ' file reported as D:\Data\master.mdf gives the folder D:\Data.
            strPath = MyFunctions.FilePathOnly(strPhysicalName)

            ' An empty folder is treated the same as a missing row and ends with "path not found".
            If (strPath <> "") Then

                ds = Nothing
                row = Nothing

                Return True
            End If
        End If

        ds = Nothing
        row = Nothing

        strDbError = "path not found"
        Return False

    End Function

    ''' <summary>
    ''' Checks sys.databases on the given server over a trusted connection with no database named,
    ''' independent of the fields stored by the constructor. The server name is validated before the
    ''' database name, and fExists is True only when the count is above zero.
    ''' </summary>
    Public Function CheckIfNornetroListenerDatabaseExists( _
            ByVal strSqlServerName As String, _
            ByVal strDbName As String, _
            ByRef fExists As Boolean, _
            ByRef strDbError As String) _
            As Boolean

        Dim ds As DataSet
        Dim lCount As Int64
        Dim strConn As String
        Dim strSQL As String

        strDbError = ""
        fExists = False

        '---- must have a servername
        If (strSqlServerName = "") Then
            strDbError = "sql server name is required"
            Return False
        End If

        If (strDbName = "") Then
            strDbError = "database name is required"
            Return False
        End If

        '---- and a database
        strConn = "Server=" & strSqlServerName & ";Trusted_Connection=yes"
        ' The database name goes through MyData.SqlForString and is not concatenated into the SQL
        ' directly.
        strSQL = "SELECT Count(name) FROM sys.databases WHERE name=" & MyData.SqlForString(strDbName, False)

        Try
            ds = MyData.GetDataSet(strSQL, strConn, Nothing, True, True, "", "")

        Catch ex As Exception
            strDbError = "GetDataSet Exception: " & ex.Message
            Return (False)
        End Try

        If (MyData.GetFirstValue(ds, lCount)) Then

            If (lCount > 0) Then
                fExists = True
            End If
        End If

        ds = Nothing

        Return True

    End Function

End Class
