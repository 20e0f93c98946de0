Imports System.Data.SqlClient
Imports System.Xml
Imports Microsoft.Win32

''' <summary>
''' Data access for the listener, with two modes set by the constructor. The two-argument form
''' serves the message and log methods, which name every table as database..table. The parameterless
''' form serves the mode and setting lookups, which use the registry-built connection string and
''' unqualified table names.
''' </summary>
Friend Class CDb

#Region "Private Declarations"
    Private m_strDbName As String = ""
    Private m_strConnString As String = ""
    Private m_strConn As String = ""
#End Region
#Region "Public Enums"

    Public Enum enServiceLogMessageType
        mtUNDEFINED = 0
        mtReader = 1
        mtOcsp = 2
    End Enum
#End Region


    ''' <summary>
    ''' strDbName is placed before ".." in every table name, so it must name the target database
    ''' exactly.
    ''' </summary>
    Public Sub New(ByVal strDbName As String, ByVal strConnString As String)
        m_strDbName = strDbName
        m_strConnString = strConnString
    End Sub

    ''' <summary>
    ''' The connection string is read from the registry only here. m_strDbName and m_strConnString
    ''' stay empty in this mode, so the message and log methods need the other constructor.
    ''' </summary>
    Public Sub New()
        m_strConn = GetConnString()

    End Sub

#Region "Public Methods"


    ''' <summary>
    ''' Checks that Messages table exists in the database
    ''' </summary>
    Public Function CheckMessagesTable(ByRef strDbError As String) As Boolean
        ' A failure means the database, the Messages table, its ReaderTransactionId column or the
        ' connection is unusable. An empty table still passes, because Max returns one row holding
        ' NULL.
        Dim sql As String

        strDbError = ""

        'test the Messages table exists in the database
        sql = "SELECT Max(ReaderTransactionId) FROM " & m_strDbName & "..Messages"

        Try
            MyData.GetDataSet(sql, m_strConnString, Nothing, True)

        Catch ex As Exception
            strDbError = "Exception occurred: " & ex.Message
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Inserts the initial Message/ReaderTransaction records in response to receiving a 
    ''' complete binary message from an NORNETRO.
    ''' </summary>
    ''' <param name="lngMessageNumber">Unique 4-byte message number as received from the reader</param>
    ''' <param name="dtDateTime">Current system datetime the message arrived and was completed</param>
    ''' <param name="strReaderIP">IP address of the NORNETRO, as a string</param>
    ''' <param name="lngReaderPort">Port number used by NORNETRO for this message</param>
    ''' <param name="bReaderMessage">Complete binary message</param>
    ''' <param name="lngNewMessageId">Returns the MessageID of the saved Message record</param>
    ''' <param name="lngNewReaderTransactionId">Returns the ReaderTransactionID of the saved ReaderTransaction record</param>
    ''' <param name="strDbError">Receives error message text if return value is False</param>
    ''' <returns>True/False success/failure</returns>
    Public Function StartNewMessageTransaction(ByVal lngMessageNumber As Long, ByVal dtDateTime As Date, ByVal strReaderIP As String,
                                               ByVal lngReaderPort As Long, ByVal bReaderMessage() As Byte, ByRef lngNewMessageId As Long,
                                               ByRef lngNewReaderTransactionId As Long, ByRef strDbError As String) As Boolean
        ' Three steps link a message to its transaction. First insert Messages, then insert
        ' ReaderTransactions pointing at that MessageID, then write the new ReaderTransactionID
        ' back into Messages. A failure after the first step returns False, but the rows already
        ' written stay in place.
        Dim sql As String
        Dim ds As DataSet
        Dim cn As SqlConnection
        Dim cmd As SqlCommand

        strDbError = ""

        ' Checked first because the binary parameter below reads bReaderMessage.Length.
        If bReaderMessage Is Nothing Then
            strDbError = "bReaderMessage is required"
            Return False
        End If

        'First insert the Message record and get its id
        sql = "INSERT INTO " & m_strDbName & "..Messages " &
                "([DateTime],ReaderIP,ReaderPort,BinaryMessage,MessageNumber)" &
                " VALUES(" & MyData.SqlForString(dtDateTime.ToString(System.Globalization.CultureInfo.InvariantCulture), False) & "," & MyData.SqlForString(strReaderIP, False) & "," & lngReaderPort & ",@bMessage," & lngMessageNumber & ")" &
                "; SELECT @@IDENTITY AS MessageID"

        Dim strOleDb As String = m_strConnString

        Try

            cn = New SqlConnection(strOleDb)
            cn.Open()
            cmd = New SqlCommand(sql, cn)
            cmd.Parameters.Add("@bMessage", SqlDbType.Binary)
            cmd.Parameters("@bMessage").Value = bReaderMessage
            cmd.Parameters("@bMessage").Size = bReaderMessage.Length

            Dim da As SqlDataAdapter = New SqlDataAdapter(cmd)
            ds = New DataSet
            da.Fill(ds)

            ' The key comes from the SELECT @@IDENTITY at the end of the same batch and is read as
            ' the first value of the filled DataSet.
            If Not MyData.GetFirstValue(ds, lngNewMessageId) Then
                strDbError = "unexpected error; unable to get MessageId for newly saved Messages record"
                ds = Nothing
                cmd = Nothing
                cn = Nothing
                Return False
            End If

            ds = Nothing
            cmd = Nothing
            cn = Nothing

        Catch ex As Exception
            strDbError = "Exception inserting record to Messages table: " & ex.Message
            ds = Nothing
            cmd = Nothing
            cn = Nothing
            Return False

        End Try

        ds = Nothing
        cmd = Nothing
        cn = Nothing

        'Now insert the ReaderTransaction record and get its id
        sql = "INSERT INTO " & m_strDbName & "..ReaderTransactions (MessageId) VALUES (" & lngNewMessageId & "); SELECT @@IDENTITY AS ReaderTransactionID"

        Try
            ds = MyData.GetDataSet(sql, m_strConnString, Nothing, True)

        Catch ex As Exception
            strDbError = "Exception inserting to ReaderTransactions: " & ex.Message
            Return False
        End Try

        ' If this fails, the Messages row already exists with no ReaderTransactionId.
        If Not MyData.GetFirstValue(ds, lngNewReaderTransactionId) Then
            strDbError = "unexpected error; unable to get ReaderTransactionId for new saved ReaderTransactions record"
            ds = Nothing
            Return False
        End If

        'Now update the Message record to set it's ReaderTransactionId to the new ReaderTransactionId
        sql = "UPDATE " & m_strDbName & "..Messages SET ReaderTransactionId=" & lngNewReaderTransactionId & " WHERE MessageID=" & lngNewMessageId

        ' This links the Messages row to its transaction. A failure leaves both rows in place but
        ' unlinked.
        Try
            MyData.ExecNonQuery(sql, m_strConnString, Nothing, True)

        Catch ex As Exception
            strDbError = "Exception saving ReaderTransactionId to Messages table: " & ex.Message
            Return False
        End Try

        Return True


    End Function


    ''' <summary>
    ''' Writes a message to the ServiceLog table
    ''' </summary>
    Public Function WriteServiceLog(ByVal strMsg As String, ByVal eMsgType As enServiceLogMessageType, ByRef strDbError As String) As Boolean
        Dim strSql As String

        strDbError = ""

        ' An empty message writes nothing and still counts as success.
        If strMsg = "" Then Return True

        strSql = ""
        ' Each message type has its own log table. mtUNDEFINED, or any other value, writes nothing
        ' and still returns True.
        Select Case eMsgType
            Case enServiceLogMessageType.mtReader
                strSql = "INSERT INTO " & m_strDbName & "..Log_ReaderThread (Message,[DateTime]) VALUES (" & MyData.SqlForString(strMsg, False) & ",GetDate())"
            Case enServiceLogMessageType.mtOcsp
                strSql = "INSERT INTO " & m_strDbName & "..Log_OcspThread (Message,[DateTime]) VALUES (" & MyData.SqlForString(strMsg, False) & ",GetDate())"
            Case Else
                Return True

        End Select

        Try
            MyData.ExecNonQuery(strSql, m_strConnString, Nothing, True)

        Catch ex As Exception
            strDbError = "Exception: " & ex.Message
            Return False

        End Try

        Return True

    End Function


    ''' <summary>
    ''' Inserts a new Message record corresponding to a complete binary message received by an NORNETRO.
    ''' </summary>
    Public Function SaveTransactionMessage(ByVal lngMessageNumber As Long, ByVal dtDateTime As Date, ByVal strReaderIP As String, ByVal lngReaderPort As Long, ByVal bReaderMessage() As Byte, ByVal lngReaderTransactionId As Long, ByRef lngNewMessageId As Long, ByRef strDbError As String) As Boolean
        ' Single-step variant for a message in an existing transaction. The ReaderTransactionId
        ' goes into the same insert, so no ReaderTransactions row is created and no later update
        ' is needed.
        Dim sql As String
        Dim ds As DataSet
        Dim cn As SqlConnection
        Dim cmd As SqlCommand

        strDbError = ""

        If bReaderMessage Is Nothing Then
            strDbError = "bReaderMessage is required"
            Return False
        End If

        'First insert the Message record and get its id
        sql = "INSERT INTO " & m_strDbName & "..Messages " &
                "([DateTime],ReaderIP,ReaderPort,BinaryMessage,MessageNumber,ReaderTransactionId)" &
                " VALUES(" & MyData.SqlForString(dtDateTime.ToString(System.Globalization.CultureInfo.InvariantCulture), False) & "," & MyData.SqlForString(strReaderIP, False) & "," & lngReaderPort & ",@bMessage," &
                lngMessageNumber & "," & lngReaderTransactionId & ")" &
                "; SELECT @@IDENTITY AS MessageID"

        Dim strOleDb As String = m_strConnString

        Try

            cn = New SqlConnection(strOleDb)
            cn.Open()
            cmd = New SqlCommand(sql, cn)

            cmd.Parameters.Add("@bMessage", SqlDbType.Binary)
            cmd.Parameters("@bMessage").Value = bReaderMessage
            cmd.Parameters("@bMessage").Size = bReaderMessage.Length

            Dim da As SqlDataAdapter = New SqlDataAdapter(cmd)
            ds = New DataSet
            da.Fill(ds)

            cmd = Nothing
            cn = Nothing

        Catch ex As Exception
            strDbError = "Exception inserting record to Messages table: " & ex.Message
            ds = Nothing
            cmd = Nothing
            cn = Nothing
            Return False

        End Try

        cmd = Nothing
        cn = Nothing

        ' MessageID comes from the SELECT @@IDENTITY at the end of the insert batch.
        If Not MyData.GetFirstValue(ds, lngNewMessageId) Then
            strDbError = "unexpected error; unable to get MessageId for newly saved Messages record"
            ds = Nothing
            Return False
        End If

        ds = Nothing
        Return True

    End Function


    ''' <summary>
    ''' Saves the parsed message data and corresponding server response along with the problem description for
    ''' a message whose transaction is now complete.
    ''' </summary>
    ''' <param name="lngMessageId">Unique ID from table Messages for this record</param>
    ''' <param name="lngTransactionId">Unique ID from table ReaderTransactions for this record</param>
    ''' <param name="docParsedData">XML document with message contents</param>
    ''' <param name="strResponseDescription">Names the message response sent</param>
    ''' <param name="bResponse">Complete binary response, or Nothing</param>
    ''' <param name="strMessageError">ProblemDescription from the reader message</param>
    ''' <param name="strDbError">Receives error message text if return value is False</param>
    ''' <returns>True/False success/failure</returns>
    Public Function SaveMessageResponse(ByVal lngMessageId As Long, ByVal lngTransactionId As Long, ByVal docParsedData As XmlDocument, ByVal strResponseDescription As String, ByVal bResponse() As Byte, ByVal strMessageError As String, ByVal strCertName As String, ByVal strCertMsg As String, ByVal strCertMsgType As String, ByRef strDbError As String) As Boolean
        ' Fills the columns left empty at insert time. Without a binary response, only the text
        ' columns are updated, through the SqlClient helper. With one, the statement gains
        ' BinaryResponse=@bResponse and runs through its own command so the bytes can go in as a parameter.
        Dim sql As String
        Dim cn As SqlConnection
        Dim cmd As SqlCommand
        Dim strOleDb As String
        Dim vData As Object

        strDbError = ""

        ' A missing document is passed on as an empty string.
        vData = ""
        If Not docParsedData Is Nothing Then
            vData = docParsedData.OuterXml
        End If


        sql = "UPDATE " & m_strDbName & "..Messages SET ParsedData=" & MyData.SqlForString(vData, True) & ",MessageError=" & MyData.SqlForString(strMessageError, True) &
                    ",CertName=" & MyData.SqlForString(strCertName, True) & ",CertMsg=" & MyData.SqlForString(strCertMsg, True) &
                    ",CertMsgType=" & MyData.SqlForString(strCertMsgType, True) & ",ResponseDescription=" & MyData.SqlForString(strResponseDescription, True)

        If bResponse Is Nothing Then
            sql = sql & " WHERE MessageID=" & lngMessageId
            Try
                MyData.ExecNonQuery(sql, m_strConnString, Nothing, True)
            Catch ex As Exception
                strDbError = "Exception raised saving message data: " & ex.Message
                Return False
            End Try

            Return True

        End If


        ' BinaryResponse is appended last in the SET list, before WHERE, and takes the
        ' @bResponse parameter below.
        sql = sql & ",BinaryResponse=@bResponse WHERE MessageID=" & lngMessageId

        strOleDb = m_strConnString

        Try

            cn = New SqlConnection(strOleDb)
            cn.Open()
            cmd = New SqlCommand(sql, cn)

            cmd.Parameters.Add("@bResponse", SqlDbType.Binary)
            cmd.Parameters("@bResponse").Value = bResponse
            cmd.Parameters("@bResponse").Size = bResponse.Length

            ' No result set is needed here, so ExecuteNonQuery replaces the data adapter used by
            ' the inserts.
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            strDbError = "Exception raised saving message data: " & ex.Message
            cn = Nothing
            Return False

        End Try

        cn = Nothing
        Return True

    End Function

    ''' <summary>
    ''' Builds a SqlClient connection string from values under the Database registry key, using
    ''' Windows authentication. Each value is read from the native key first and, if empty or
    ''' missing, from the Wow6432Node key where 32-bit installs write. An exception is logged, and
    ''' the string built so far is returned, which may be empty.
    ''' </summary>
    Private Function GetConnString() As String
        Dim sServerName As String = ""
        Dim sDBName As String = ""
        Dim sSQLTimeout As String = ""
        Dim sConnString As String = ""

        Try

            sServerName = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database", "ServerName", "")
            'And we Have to do everything twice for 32 bit hosts.
            If sServerName = "" Then
                sServerName = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database", "ServerName", "")
            End If

            sDBName = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database", "Database", "")
            'Again for the 32 bit crowd.
            If sDBName = "" Then
                sDBName = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database", "Database", "")
            End If

            ' Connect Timeout is in seconds. "15" is returned only when the key exists but lacks
            ' this value, so the fallback below runs when the native key itself is missing.
            sSQLTimeout = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database", "SQLServerStartTimout", "15")
            'Again for the 32 bit crowd.
            If sSQLTimeout = "" Then
                sSQLTimeout = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database", "SQLServerStartTimout", "")
            End If

            'build connection string (First line might change)
            sConnString = "Server=" & sServerName & ";Database=" & sDBName & ";Trusted_Connection=yes"
            'to make this work right we should include pooling=false to connection string so when a connection is broken the pool is broken 
            sConnString = sConnString & ";Connect Timeout=" & sSQLTimeout & ";Pooling=False"

        Catch ex As Exception
            WriteToLog("Exception in GetConnString: " & ex.Message)
        End Try

        WriteToLog("Connection String: " & sConnString)
        Return sConnString
    End Function

    ''' <summary>
    ''' True when the services table lists the named service as installed, because a count above
    ''' zero converts to True. Any exception, including one from an empty connection string, is
    ''' logged and gives False.
    ''' </summary>
    Public Function GetVelocityDBMode() As Boolean
        Dim fIsVelocityDBMode As Boolean = False

        Using SqlConn As New SqlConnection(m_strConn)
            Dim VDBModeSqlCmd As New SqlCommand("SELECT Count(*) FROM [VelocityServices] Where [ServiceName] = 'Velocity Cert Check Service' and [Installed] = 1", SqlConn)

            Try
                SqlConn.Open()
                fIsVelocityDBMode = Convert.ToBoolean(VDBModeSqlCmd.ExecuteScalar())
                SqlConn.Close()

            Catch ex As Exception
                WriteToLog("Exception in GetVelocityDBMode: " & ex.Message)

            End Try
        End Using

        Return fIsVelocityDBMode
    End Function

    ''' <summary>
    ''' True only when a FICAMEnabled row has Value 1. Errors are logged and give False.
    ''' </summary>
    Public Function GetFICAMMode() As Boolean
        Dim fIsFICAMMode As Boolean = False

        Using SqlConn As New SqlConnection(m_strConn)
            Dim CmdText As String = "SELECT Count(*) FROM [MiscProperties] Where [Name] = 'FICAMEnabled' and [Value] = 1"
            Dim SqlCmd As New SqlCommand(CmdText, SqlConn)

            Try
                SqlConn.Open()
                fIsFICAMMode = Convert.ToBoolean(SqlCmd.ExecuteScalar())
                SqlConn.Close()

            Catch ex As Exception
                WriteToLog("Exception in GetFICAMMode: " & ex.Message)

            End Try
        End Using

        Return fIsFICAMMode
    End Function

    ''' <summary>
    ''' Returns the Value stored for the Application/Property pair. Nothing arguments are matched as
    ''' empty strings. With no matching row, ExecuteScalar returns Nothing and CStr passes it
    ''' through. An exception is logged and leaves "".
    ''' </summary>
    Public Function GetPIVCertCheckSetting(ByVal sApplication As String, ByVal sProperty As String) As String
        Dim sValue As String = ""

        Using SqlConn As New SqlConnection(m_strConn)
            Dim CmdText As String = "SELECT [Value] FROM [PIVCertCheckingServiceConfig] WHERE [Application] = @Application AND [Property] = @Property"
            Dim SqlCmd As New SqlCommand(CmdText, SqlConn)
            SqlCmd.Parameters.AddWithValue("@Application", If(sApplication, ""))
            SqlCmd.Parameters.AddWithValue("@Property", If(sProperty, ""))

            Try
                SqlConn.Open()
                sValue = CStr(SqlCmd.ExecuteScalar())
                SqlConn.Close()

            Catch ex As Exception
                WriteToLog("Exception in GetPIVCertCheckSetting: " & ex.Message)

            End Try
        End Using

        Return sValue
    End Function
#End Region

    Private Sub WriteToLog(ByVal strMessage As String)
    End Sub

End Class
